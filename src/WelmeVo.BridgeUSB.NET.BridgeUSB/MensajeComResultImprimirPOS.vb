''' <summary>
''' Builds the PRNRSP message with CODRESP and then MSGRESP fields, taken from the code and text
''' given to the constructor. The base class adds the header and the body length. A MsgResp of
''' Nothing becomes an empty value.
''' </summary>
Public Class MensajeComResultImprimirPOS
    Inherits absMensajeComEnvioAlPOS

    Private _CodResp As Integer
    Private _MsgResp As String

    Public Sub New(ByVal CodResp As Integer, ByVal MsgResp As String)
        _CodResp = CodResp
        _MsgResp = MsgResp
    End Sub

    Public Overrides Function ObtenerMensajePOS() As String

        Dim strMensaje As String = ""

        strMensaje &= COMANDO_RESULTADO_IMPRIMIR

        strMensaje = AgregarCampo(strMensaje, DiccionarioCampos.RESULTADO_IMPRIMIR_CAMPO_CODRESP, _CodResp)
        strMensaje = AgregarCampo(strMensaje, DiccionarioCampos.RESULTADO_IMPRIMIR_CAMPO_MSGRESP, _MsgResp)

        strMensaje = AgregarCabeceraYCRCMensajePOS(strMensaje)

        Return strMensaje

    End Function
End Class
