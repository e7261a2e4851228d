''' <summary>
''' Parses POS replies laid out as &lt;INICMD&gt;, a six-character command, fields written
''' &lt;CAMPO&gt;name&lt;VALOR&gt;value&lt;FS&gt;, then &lt;FINCMD&gt;&lt;LRC&gt; and five length
''' digits. ControlarCRCYRecortarMensajePOS strips header and trailer and throws when the body
''' length differs from those digits. ObtenerCamposMensaje then drops the command, removes up to ten
''' '&amp;' until one begins "&amp;amp;", and splits fields into a dictionary; it throws on a
''' repeated name and ignores text after the last &lt;FS&gt;. For
''' "&lt;INICMD&gt;PINRSP&lt;CAMPO&gt;CODRESP&lt;VALOR&gt;0&lt;FS&gt;&lt;FINCMD&gt;&lt;LRC&gt;00032",
''' it yields CODRESP=0. ObtenerValorCampo throws with the field name as message when a name is
''' missing; ExisteCampoEnLista ignores case and spaces.
''' </summary>
Public Class HelperMensajeria

#Region "Atributos de clase"
    Private Const LARGO_NOMBRE_COMANDO As Integer = 6
    Private Const INICIO_ELEMENTO As String = "<"
    Private Const FIN_ELEMENTO As String = ">"
    Private Const PREFIJO_MENSAJE As String = "INICMD"
    Private Const SUFIJO_MENSAJE As String = "FINCMD"
    Private Const CAMPO_LRC As String = "LRC"
    Private Const LARGO_LRC As Integer = 5
    Private Const NOMBRE_CAMPO As String = "CAMPO"
    Private Const VALOR_CAMPO As String = "VALOR"
    Private Const SEPARADOR_CAMPO As String = "FS"
#End Region

#Region "Variables de instancia"
#End Region

#Region " Métodos públicos "
#End Region

#Region " Métodos Privados "

    Public Function ObtenerCamposMensaje(ByVal Msg As String) As Generic.Dictionary(Of String, String)


        Dim ListaCampos As New Generic.Dictionary(Of String, String)
        Dim StrCampoActual As String, PosInCampo As String, PosInValor As String
        Dim NombreCampo As String, ValorCampo As String
        Msg = ControlarCRCYRecortarMensajePOS(Msg)
        Msg = Right(Msg, Len(Msg) - LARGO_NOMBRE_COMANDO)

        Msg = QuitarCaracteresEspeciales(Msg)

        While Msg.IndexOf("<FS>") <> -1

            StrCampoActual = Left(Msg, Msg.IndexOf("<FS>"))

            PosInCampo = StrCampoActual.IndexOf("<CAMPO>") + Len("<CAMPO>")
            PosInValor = StrCampoActual.IndexOf("<VALOR>") + Len("<VALOR>")

            NombreCampo = StrCampoActual.Substring(PosInCampo, PosInValor - PosInCampo - Len("<VALOR>"))

            ValorCampo = StrCampoActual.Substring(PosInValor, Len(StrCampoActual) - PosInValor)

            ListaCampos.Add(NombreCampo, ValorCampo)

            Msg = Right(Msg, Len(Msg) - Len(StrCampoActual) - Len("<FS>"))
        End While

        Return ListaCampos

    End Function

    Public Function ObtenerValorCampo(ByVal ListaCampos As Generic.Dictionary(Of String, String), ByVal Campo As String) As String

        Try
            Return ListaCampos(Campo)
        Catch ex As Exception
            Throw New Exception(Campo)
        End Try

    End Function

    Public Function ControlarCRCYRecortarMensajePOS(ByVal Msg As String) As String

        'PROXIMOS 5 CARACTERES DESPUES DEL <LRC>
        Dim LargoEsperado As Integer = CInt(Msg.Substring(Msg.LastIndexOf("<LRC>") + Len("<LRC>"), LARGO_LRC))

        'MENSAJE ORIGINAL SIN EL CRC
        Dim MsgSinLRCConCabecera As String = Left(Msg, Len(Msg) - (Len("<FINCMD><LRC>") + LARGO_LRC))

        'MENSAJE ORIGINAL SIN CRC Y SIN CABECERA
        Dim MsgSinLRCNiCabecera As String = MsgSinLRCConCabecera.Substring(Len("<INICMD>"), Len(MsgSinLRCConCabecera) - Len("<INICMD>"))

        If Len(MsgSinLRCNiCabecera) <> LargoEsperado Then
            'FALLA LRC
            Throw New Exception("FALLO LRC, LARGO ESPERADO=" & LargoEsperado & " | LARGO REAL=" & Len(MsgSinLRCNiCabecera))
        End If

        Return MsgSinLRCNiCabecera
    End Function

    Public Function QuitarCaracteresEspeciales(ByVal strMensaje As String) As String

        Dim strMensajeOriginal = Trim(strMensaje)

        Try

            Dim limite As Integer = 10

            While (strMensaje.IndexOf("&") <> -1) AndAlso (strMensaje.IndexOf("&") + 5 < Len(strMensaje)) AndAlso (strMensaje.Substring(strMensaje.IndexOf("&"), 5) <> "&amp;") AndAlso (limite > 0)
                strMensaje = strMensaje.Remove(strMensaje.IndexOf("&"), 1)
                limite = limite - 1
            End While

            Return strMensaje

        Catch
            Return strMensajeOriginal
        End Try


    End Function

    Public Function ExisteCampoEnLista(ByVal Lista As Generic.Dictionary(Of String, String), ByVal CampoKey As String) As Boolean

        For Each Campo In Lista
            If Trim(Campo.Key).ToUpper = Trim(CampoKey).ToUpper Then
                Return True
            End If
        Next

        Return False

    End Function

#End Region

End Class
