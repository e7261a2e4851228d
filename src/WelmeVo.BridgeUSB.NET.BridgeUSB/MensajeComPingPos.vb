''' <summary>
''' Builds the PINRSP message holding a single CODRESP field, with the integer code turned into
''' decimal text when it is passed to AgregarCampo.
''' </summary>
Public Class MensajeComPingPos
    Inherits absMensajeComEnvioAlPOS

    Private _codResp As Integer

    Public Sub New(ByVal CodResp As Integer)
        _codResp = CodResp
    End Sub

    Public Overrides Function ObtenerMensajePOS() As String

        Dim strMensaje As String = ""

        strMensaje &= COMANDO_RESULTADO_PING

        strMensaje = AgregarCampo(strMensaje, DiccionarioCampos.PING_RESPUESTA, _codResp)

        strMensaje = AgregarCabeceraYCRCMensajePOS(strMensaje)

        Return strMensaje

    End Function
End Class
