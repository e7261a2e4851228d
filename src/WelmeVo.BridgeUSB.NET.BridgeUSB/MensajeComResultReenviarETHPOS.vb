''' <summary>
''' Builds the ETHRSP message with four fields in fixed order: CODRESP, MSGRESP, IPENUSO and MSG,
''' the last carrying strRespuestaEthernet unchanged. The IPENUSO name comes from the Ethernet
''' request group of DiccionarioCampos rather than the result group, but both hold the same text, so
''' the output is the same. Integer values are written as decimal text.
''' </summary>
Public Class MensajeComResultReenviarETHPOS
    Inherits absMensajeComEnvioAlPOS

    Private _CodResp As Integer
    Private _MsgResp As String
    Private _strMensaje As String
    Private _IpEnUso As Integer

    Public Sub New(ByVal CodResp As Integer, ByVal MsgResp As String, ByVal strRespuestaEthernet As String, ByVal IpEnUso As Integer)
        _CodResp = CodResp
        _MsgResp = MsgResp
        _strMensaje = strRespuestaEthernet
        _IpEnUso = IpEnUso
    End Sub

    Public Overrides Function ObtenerMensajePOS() As String

        Dim strMensaje As String = ""

        strMensaje &= COMANDO_RESULTADO_REENVIO_ETHERNET

        strMensaje = AgregarCampo(strMensaje, DiccionarioCampos.RESULTADO_REENVIOETH_CAMPO_CODRESP, _CodResp)
        strMensaje = AgregarCampo(strMensaje, DiccionarioCampos.RESULTADO_REENVIOETH_CAMPO_MSGRESP, _MsgResp)
        strMensaje = AgregarCampo(strMensaje, DiccionarioCampos.ETHERNET_NOMBRE_CAMPO_IPENUSO, _IpEnUso)
        strMensaje = AgregarCampo(strMensaje, DiccionarioCampos.RESULTADO_REENVIOETH_CAMPO_MSG, _strMensaje)

        strMensaje = AgregarCabeceraYCRCMensajePOS(strMensaje)

        Return strMensaje

    End Function
End Class
