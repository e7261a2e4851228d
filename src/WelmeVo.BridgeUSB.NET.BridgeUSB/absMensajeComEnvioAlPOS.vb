''' <summary>
''' Base for outgoing POS messages, where each subclass returns its complete text from
''' ObtenerMensajePOS. Most shown subclasses start with a six-character command constant, append
''' fields with AgregarCampo, and finish with AgregarCabeceraYCRCMensajePOS. AgregarCampo appends
''' &lt;CAMPO&gt;name&lt;VALOR&gt;value&lt;FS&gt;. The wrapper adds &lt;INICMD&gt; before the body
''' and &lt;FINCMD&gt;&lt;LRC&gt; after it, followed by the body length padded to five digits, the
''' same layout HelperMensajeria checks in replies. For the body
''' "PINRSP&lt;CAMPO&gt;CODRESP&lt;VALOR&gt;0&lt;FS&gt;", the trailer is 00032. A body over 99999
''' characters gives more than five digits.
''' </summary>
Public MustInherit Class absMensajeComEnvioAlPOS

#Region "Atributos de clase"
    Protected Const INICIO_ELEMENTO As String = "<"
    Protected Const FIN_ELEMENTO As String = ">"
    Protected Const PREFIJO_MENSAJE As String = "INICMD"
    Protected Const SUFIJO_MENSAJE As String = "FINCMD"
    Protected Const CAMPO_LRC As String = "LRC"
    Protected Const LARGO_LRC As Integer = 5
    Protected Const NOMBRE_CAMPO As String = "CAMPO"
    Protected Const VALOR_CAMPO As String = "VALOR"
    Protected Const SEPARADOR_CAMPO As String = "FS"

    Protected Const COMANDO_INICIOPOS As String = "WAKRQC"
    Protected Const COMANDO_RESULTADO_REENVIO_ETHERNET As String = "ETHRSP"
    Protected Const COMANDO_RESULTADO_IMPRIMIR As String = "PRNRSP"

    Protected Const COMANDO_RESULTADO_PING As String = "PINRSP"
#End Region


    Public MustOverride Function ObtenerMensajePOS() As String

#Region "Metodos protegidos"

    Protected Function AgregarCabeceraYCRCMensajePOS(ByVal Msg As String)
        Dim StrLRC As String = ""

        StrLRC &= INICIO_ELEMENTO & PREFIJO_MENSAJE & FIN_ELEMENTO
        StrLRC &= Msg
        StrLRC &= INICIO_ELEMENTO & SUFIJO_MENSAJE & FIN_ELEMENTO
        StrLRC &= INICIO_ELEMENTO & CAMPO_LRC & FIN_ELEMENTO
        StrLRC &= Len(Msg).ToString.Trim.PadLeft(LARGO_LRC, "0")

        Return StrLRC
    End Function

    Protected Function AgregarCampo(ByVal strMensaje As String, ByVal NombreCampo As String, ByVal ValorCampo As String) As String
        strMensaje &= INICIO_ELEMENTO & NOMBRE_CAMPO & FIN_ELEMENTO & NombreCampo
        strMensaje &= INICIO_ELEMENTO & VALOR_CAMPO & FIN_ELEMENTO & ValorCampo
        strMensaje &= INICIO_ELEMENTO & SEPARADOR_CAMPO & FIN_ELEMENTO
        Return strMensaje
    End Function

#End Region

End Class
