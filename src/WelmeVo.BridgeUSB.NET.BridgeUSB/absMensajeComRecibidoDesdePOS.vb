' Parses text frames sent by a POS terminal into typed message objects. The shared factory
' ConstruirMensajeRecibido reads the six-character command code after the opening <INICMD> marker
' and builds the matching subclass; unrecognised codes fall back to a raw-text wrapper. Most
' subclasses check the code again in their constructors, then call the base ObtenerCamposMensaje.
' That method checks the length value in the trailing <LRC> field, strips the framing and command
' name, and splits the body into a name/value dictionary of <CAMPO>/<VALOR> pairs separated by
' <FS>. A nested frame inside a field value is hex-encoded before splitting and decoded
' afterwards, so its own separators do not end the outer field.
Imports WelmeVo.Common.Formatter

Public MustInherit Class absMensajeComRecibidoDesdePOS


#Region "Constantes"
    ''' <summary>
    ''' Command codes are exactly six characters; both the type lookup and the field parser slice by
    ''' this count, so a longer code would be misread.
    ''' </summary>
    Protected Const LARGO_NOMBRE_COMANDO As Integer = 6
    Protected Const INICIO_ELEMENTO As String = "<"
    Protected Const FIN_ELEMENTO As String = ">"
    Protected Const PREFIJO_MENSAJE As String = "INICMD"
    Protected Const SUFIJO_MENSAJE As String = "FINCMD"
    Protected Const SUBCOMANDO_MENSAJE As String = "SUBCOMANDO" 'usado para subcomandos de ETHRQC que contienen </FS> entre otras cosas
    Protected Const CAMPO_LRC As String = "LRC"
    ''' <summary>
    ''' The value after &lt;LRC&gt; is always read as exactly five digits, e.g. "00026".
    ''' </summary>
    Protected Const LARGO_LRC As Integer = 5
    Protected Const NOMBRE_CAMPO As String = "CAMPO"
    Protected Const VALOR_CAMPO As String = "VALOR"
    Protected Const SEPARADOR_CAMPO As String = "FS"
    Protected Const COMANDO_RESPUESTA_INICIO As String = "WAKRSP"
    Protected Const COMANDO_RESPUESTA_ETHERNET As String = "ETHRQC"
    Protected Const COMANDO_RESPUESTA_ETHERNET_HTTP As String = "ESMRQC"
    Protected Const COMANDO_RESPUESTA_IMPRIMIR As String = "PRNRQC"
    Protected Const COMANDO_RESPUESTA_PING As String = "PINRQC"

    ''' <summary>
    ''' RespuestaParaAPI also serves as the fallback for any command code not matched in
    ''' GetTipoMensajeFromStr.
    ''' </summary>
    Enum TipoMensajeRecibidoDesdePOS
        RespuestaInicioPOS
        RespuestaParaReenviarPorETH
        RespuestaParaReenviarPorETHHttp
        RespuestaParaImprimir
        RespuestaParaAPI
        RespuestaComPing
    End Enum

#End Region

    MustOverride ReadOnly Property TipoMensajeRecibido As TipoMensajeRecibidoDesdePOS

    ''' <summary>
    ''' Classifies the frame once, then the chosen constructor validates the same code again.
    ''' GetTipoMensajeFromStr throws for frames shorter than 14 characters, so such input never
    ''' reaches a constructor.
    ''' </summary>
    Public Shared Function ConstruirMensajeRecibido(strMensajeRecibido As String) As absMensajeComRecibidoDesdePOS
        Dim TipoMensaje As TipoMensajeRecibidoDesdePOS = GetTipoMensajeFromStr(strMensajeRecibido)
        Dim mensaje As absMensajeComRecibidoDesdePOS
        Select Case TipoMensaje
            Case TipoMensajeRecibidoDesdePOS.RespuestaInicioPOS
                mensaje = New MensajeComRespInicio(strMensajeRecibido)
            Case TipoMensajeRecibidoDesdePOS.RespuestaParaReenviarPorETH
                mensaje = New MensajeComRespReenviarETH(strMensajeRecibido)
            Case TipoMensajeRecibidoDesdePOS.RespuestaParaReenviarPorETHHttp
                mensaje = New MensajeComRespReenviarETHHttp(strMensajeRecibido)
            Case TipoMensajeRecibidoDesdePOS.RespuestaParaImprimir
                mensaje = New MensajeComRespImprimir(strMensajeRecibido)
            Case TipoMensajeRecibidoDesdePOS.RespuestaComPing
                mensaje = New MensajeComPing(strMensajeRecibido)
            ' Any unknown command code lands here, and that class keeps the raw frame without
            ' validating or parsing it.
            Case Else
                mensaje = New MensajeComRespParaAPI(strMensajeRecibido)
        End Select

        Return mensaje
    End Function

    ''' <summary>
    ''' The order of steps matters. The LRC step must run first because it strips the outer
    ''' &lt;FINCMD&gt;, so the later subcommand search finds the nested frame's &lt;FINCMD&gt;
    ''' rather than the outer one.
    ''' </summary>
    Protected Function ObtenerCamposMensaje(Msg As String) As Dictionary(Of String, String)
        Dim ListaCampos As New Dictionary(Of String, String)

        'Control LRC
        Msg = ControlarCRCYRecortarMensajePOS(Msg)

        ' Recorto el mensaje
        Msg = Strings.Right(Msg, Len(Msg) - LARGO_NOMBRE_COMANDO)
        Dim haySubComando As Boolean = False

        If Me.TieneSubComando(Msg) Then
            Msg = Me.FormatearMsgParaSubComando(Msg)
            haySubComando = True
        End If

        ' Each pass consumes one segment ending in <FS>. Text after the last <FS> is ignored, and
        ' a body with no <FS> yields an empty dictionary.
        While Msg.IndexOf(INICIO_ELEMENTO & SEPARADOR_CAMPO & FIN_ELEMENTO) <> -1
            Dim strMsgCampo = ""
            strMsgCampo = Strings.Left(Msg, Msg.IndexOf(INICIO_ELEMENTO & SEPARADOR_CAMPO & FIN_ELEMENTO))
            Dim PosCampoIni, PosValorIni As String
            Dim strNombreCampo, strValorCampo As String
            ' The name lies between the end of <CAMPO> and the start of <VALOR>; the value runs
            ' from the end of <VALOR> to the separator. For "<CAMPO>NROSERIE<VALOR>123", name
            ' start is 7, value start is 22, name length is 22-7-7=8 giving "NROSERIE", and value
            ' is "123".
            PosCampoIni = strMsgCampo.IndexOf(INICIO_ELEMENTO + NOMBRE_CAMPO + FIN_ELEMENTO) + Len(INICIO_ELEMENTO & NOMBRE_CAMPO & FIN_ELEMENTO)
            PosValorIni = strMsgCampo.IndexOf(INICIO_ELEMENTO & VALOR_CAMPO & FIN_ELEMENTO) + Len(INICIO_ELEMENTO & VALOR_CAMPO & FIN_ELEMENTO)
            strNombreCampo = (strMsgCampo.Substring(PosCampoIni, (PosValorIni - PosCampoIni - Len(INICIO_ELEMENTO & VALOR_CAMPO & FIN_ELEMENTO))))
            strValorCampo = (strMsgCampo.Substring(PosValorIni, (Len(strMsgCampo) - PosValorIni)))
            ' Dictionary.Add throws ArgumentException if a field name repeats within one message.
            If haySubComando AndAlso EsSubComando(strValorCampo) Then
                ListaCampos.Add(strNombreCampo, Me.ObtenerValorSubComando(strValorCampo))
            Else
                ListaCampos.Add(strNombreCampo, strValorCampo)
            End If

            ' Drops the consumed segment plus the four characters of "<FS>".
            Msg = Strings.Right(Msg, Len(Msg) - Len(strMsgCampo) - Len(INICIO_ELEMENTO & SEPARADOR_CAMPO & FIN_ELEMENTO))
        End While
        Return ListaCampos
    End Function

    ''' <summary>
    ''' True when the body, with the command name already removed, still contains an &lt;INICMD&gt;
    ''' marker, meaning a nested frame sits inside a field value.
    ''' </summary>
    Private Function TieneSubComando(msg As String) As Boolean

        Return msg.IndexOf(INICIO_ELEMENTO & PREFIJO_MENSAJE & FIN_ELEMENTO) >= 0

    End Function

    ''' <summary>
    ''' Encodes the first nested frame only. Its span runs from &lt;INICMD&gt; through the first
    ''' &lt;FINCMD&gt;, plus the 10 characters of "&lt;LRC&gt;" and five digits. E.g. nested start
    ''' 40 and &lt;FINCMD&gt; at 90 gives 90+8+10-40 = 68 characters. Replace swaps every identical
    ''' copy of that span.
    ''' </summary>
    Private Function FormatearMsgParaSubComando(Msg As String) As String
        Dim formateador As New FormatoASCII()

        Dim indexInicioSubComando As Integer = Msg.IndexOf(INICIO_ELEMENTO & PREFIJO_MENSAJE & FIN_ELEMENTO)

        ' Eight characters, the length of the <FINCMD> marker that the span must include.
        Dim largoPrefijo As Integer = INICIO_ELEMENTO.Length + SUFIJO_MENSAJE.Length + FIN_ELEMENTO.Length
        Dim largoCampoLrc As Integer = INICIO_ELEMENTO.Length + CAMPO_LRC.Length + FIN_ELEMENTO.Length + LARGO_LRC

        Dim largoSubComando As Integer = Msg.IndexOf(INICIO_ELEMENTO & SUFIJO_MENSAJE & FIN_ELEMENTO) + largoPrefijo + largoCampoLrc - indexInicioSubComando

        Dim SubComando As String = Msg.Substring(indexInicioSubComando, largoSubComando)

        ' The nested markup is replaced by the marker plus this ASCIItoHEX form, so the outer <FS>
        ' split runs over the encoded text instead of the nested separators.
        Dim SubComandoHex As String = formateador.ASCIItoHEX(SubComando)

        Return Msg.Replace(SubComando, SUBCOMANDO_MENSAJE & SubComandoHex)

    End Function

    ''' <summary>
    ''' Requires strictly more characters than the marker, so a value consisting only of
    ''' "SUBCOMANDO" is kept as plain text.
    ''' </summary>
    Private Function EsSubComando(strVal As String) As Boolean

        Return Len(strVal) > SUBCOMANDO_MENSAJE.Length AndAlso Strings.Left(strVal, SUBCOMANDO_MENSAJE.Length) = SUBCOMANDO_MENSAJE

    End Function

    ''' <summary>
    ''' Drops the marker and decodes the rest with HEXtoASCII, returning the whole nested frame
    ''' including its own &lt;INICMD&gt;, &lt;FINCMD&gt; and &lt;LRC&gt;.
    ''' </summary>
    Private Function ObtenerValorSubComando(strVal As String) As String
        Dim formateador As New FormatoASCII()
        strVal = strVal.Substring(SUBCOMANDO_MENSAJE.Length, Len(strVal) - SUBCOMANDO_MENSAJE.Length)
        strVal = formateador.HEXtoASCII(strVal)
        Return strVal
    End Function


    ''' <summary>
    ''' A missing key, or any other failure of the lookup, yields an empty string, which callers
    ''' using Val turn into 0.
    ''' </summary>
    Protected Function ObtenerValorCampo(ListaCampos As Dictionary(Of String, String), ByVal Campo As String) As String
        Try
            Return ListaCampos(Campo)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Shared so the factory can classify before any instance exists. It needs at least 14
    ''' characters, 8 for "&lt;INICMD&gt;" plus the six-character code, and takes the code from
    ''' characters 8 to 13.
    ''' </summary>
    Protected Shared Function GetTipoMensajeFromStr(StrMensaje As String) As TipoMensajeRecibidoDesdePOS

        Dim largoComandoIni As Integer = Len(INICIO_ELEMENTO & PREFIJO_MENSAJE & FIN_ELEMENTO)

        If StrMensaje.Length < largoComandoIni + LARGO_NOMBRE_COMANDO Then
            Throw New Exception("Mensaje: " & StrMensaje & " ,respondido por el POS, no reconocido!")
        End If

        Dim CodigoRespuesta As String = StrMensaje.Substring(largoComandoIni, LARGO_NOMBRE_COMANDO)

        '***************************************** ACA VAN LOS TIPOS DE RESPUESTAS DE COMANDOS ********************************************
        Select Case CodigoRespuesta
            Case COMANDO_RESPUESTA_INICIO   'INICIO POS EMPAPPVER / ADN01 009 
                Return TipoMensajeRecibidoDesdePOS.RespuestaInicioPOS
            Case COMANDO_RESPUESTA_ETHERNET 'RESPUESTA DE COMANDO ETHRQC (Envio de mensaje por Ethernet)
                Return TipoMensajeRecibidoDesdePOS.RespuestaParaReenviarPorETH
            Case COMANDO_RESPUESTA_ETHERNET_HTTP 'RESPUESTA DE COMANDO ESMRQC (Envio de mensaje por Ethernet)
                Return TipoMensajeRecibidoDesdePOS.RespuestaParaReenviarPorETHHttp
            Case COMANDO_RESPUESTA_IMPRIMIR 'RESPUESTA DE COMANDO PRNRQC (Imprimir)
                Return TipoMensajeRecibidoDesdePOS.RespuestaParaImprimir
            Case COMANDO_RESPUESTA_PING
                Return TipoMensajeRecibidoDesdePOS.RespuestaComPing
            Case Else
                Return TipoMensajeRecibidoDesdePOS.RespuestaParaAPI
        End Select
        '***************************************** ACA VAN LOS TIPOS DE RESPUESTAS DE COMANDOS ********************************************

    End Function

    ''' <summary>
    ''' The "LRC" here is compared as a length: the five digits must equal the character count
    ''' between &lt;INICMD&gt; and &lt;FINCMD&gt;. In
    ''' "&lt;INICMD&gt;PINRQC&lt;CAMPO&gt;A&lt;VALOR&gt;1&lt;FS&gt;&lt;FINCMD&gt;&lt;LRC&gt;00026"
    ''' (52 characters), dropping the last 18 and the first 8 leaves 26, which matches. CInt throws
    ''' if those five characters are not numeric.
    ''' </summary>
    Protected Function ControlarCRCYRecortarMensajePOS(Msg As String) As String

        '***************************************** CONTROL DE CRC ********************************************
        Dim LRC_MSG_POS As Integer = CInt(Msg.Substring(Msg.LastIndexOf(INICIO_ELEMENTO + CAMPO_LRC + FIN_ELEMENTO) + Len(INICIO_ELEMENTO & CAMPO_LRC & FIN_ELEMENTO), LARGO_LRC))
        ' Cuts 18 characters by position, so the frame must end exactly with "<FINCMD><LRC>" and
        ' five digits.
        Dim mensajeSinLrc As String = (Strings.Left(Msg, Len(Msg) - (Len(INICIO_ELEMENTO & SUFIJO_MENSAJE & FIN_ELEMENTO & INICIO_ELEMENTO & CAMPO_LRC & FIN_ELEMENTO) + LARGO_LRC)))
        Dim mensajeReal As String = mensajeSinLrc.Substring(Len(INICIO_ELEMENTO & PREFIJO_MENSAJE & FIN_ELEMENTO), Len(mensajeSinLrc) - Len(INICIO_ELEMENTO & PREFIJO_MENSAJE & FIN_ELEMENTO))

        If Not (Len(mensajeReal) = LRC_MSG_POS) Then
            Throw New Exception("Error de comprabcion de LRC de respuesta. Largo en LRC: " & LRC_MSG_POS & " , Largo real: " & Len(mensajeReal))
        End If
        '***************************************** CONTROL DE CRC ********************************************
        Return mensajeReal
    End Function

End Class

''' <summary>
''' Reuses the Ethernet parsing and properties; only the expected type differs. Because TIPO_MENSAJE
''' is an overridable function, the base constructor's validation call dispatches to this override,
''' so an ESMRQC frame passes and an ETHRQC frame is rejected.
''' </summary>
Public Class MensajeComRespReenviarETHHttp
    Inherits MensajeComRespReenviarETH

    Private Msg As String = ""
    Protected Overrides Function TIPO_MENSAJE() As TipoMensajeRecibidoDesdePOS
        Return TipoMensajeRecibidoDesdePOS.RespuestaParaReenviarPorETHHttp
    End Function
    Sub New(strRespuesta As String)
        MyBase.New(strRespuesta)

    End Sub
    Public Overrides ReadOnly Property TipoMensajeRecibido As TipoMensajeRecibidoDesdePOS
        Get
            Return Me.TIPO_MENSAJE()
        End Get
    End Property


End Class

Public Class MensajeComRespReenviarETH
    Inherits absMensajeComRecibidoDesdePOS
    Private Msg As String = ""

    Public Property NroSerie As String
    Public Property AppVer As Integer
    Public Property DireccionDestinatario As String
    Public Property PuertoDestinatario As Integer
    Public Property DireccionDestinatario2 As String
    Public Property PuertoDestinatario2 As Integer
    Public Property MensajeEthernet As String
    Public Property TimeoutSegundos As Integer
    Public Property TimeoutCnxSegundos As Integer
    Public Property IpEnUso As Integer
    Protected Overridable Function TIPO_MENSAJE() As TipoMensajeRecibidoDesdePOS
        Return TipoMensajeRecibidoDesdePOS.RespuestaParaReenviarPorETH
    End Function
    Sub New(strRespuesta As String)
        ' TIPO_MENSAJE() is overridable, so in a derived instance this compares against the
        ' derived type code.
        If Not absMensajeComRecibidoDesdePOS.GetTipoMensajeFromStr(strRespuesta) = TIPO_MENSAJE() Then
            Throw New Exception("Error al crear mensaje del tipo " & TIPO_MENSAJE().ToString & " con respuesta: " & strRespuesta)
        End If
        Msg = strRespuesta
        ' Parses immediately, so a length mismatch or duplicate field name makes construction
        ' throw.
        UnParsingDelMensajeEthernet()
    End Sub
    Public Overrides ReadOnly Property TipoMensajeRecibido As TipoMensajeRecibidoDesdePOS
        Get
            Return Me.TIPO_MENSAJE()
        End Get
    End Property

    Private Sub UnParsingDelMensajeEthernet()

        Dim ListaCampos As Dictionary(Of String, String) = ObtenerCamposMensaje(Msg)

        NroSerie = ObtenerValorCampo(ListaCampos, "NROSERIE")
        ' Val turns a missing or non-numeric field into 0 rather than throwing.
        AppVer = Val(ObtenerValorCampo(ListaCampos, "APPVER"))
        DireccionDestinatario = ObtenerValorCampo(ListaCampos, "DIRECCION")
        PuertoDestinatario = Val(ObtenerValorCampo(ListaCampos, "PUERTO"))
        DireccionDestinatario2 = ObtenerValorCampo(ListaCampos, "DIRECCION2")
        PuertoDestinatario2 = Val(ObtenerValorCampo(ListaCampos, "PUERTO2"))
        TimeoutSegundos = Val(ObtenerValorCampo(ListaCampos, "TIMEOUT"))
        TimeoutCnxSegundos = Val(ObtenerValorCampo(ListaCampos, "TIMEOUTCNX"))
        IpEnUso = Val(ObtenerValorCampo(ListaCampos, "IPENUSO"))

        ' A field that held a nested frame, this one included, arrives here already decoded by
        ' ObtenerCamposMensaje.
        MensajeEthernet = ObtenerValorCampo(ListaCampos, "MSG")
    End Sub


End Class

''' <summary>
''' Validated and parsed in the constructor like the Ethernet message; numeric fields become 0 when
''' absent.
''' </summary>
Public Class MensajeComRespImprimir
    Inherits absMensajeComRecibidoDesdePOS
    Private Msg As String = ""
    Private Const TIPO_MENSAJE As TipoMensajeRecibidoDesdePOS = TipoMensajeRecibidoDesdePOS.RespuestaParaImprimir

    Public Property NroSerie As String
    Public Property AppVer As Integer
    Public Property TipoImpresora As Integer
    Public Property NomImpresora As String
    Public Property Copias As Integer
    Public Property DisVoucher As String

Sub New(strRespuesta As String)
    If Not absMensajeComRecibidoDesdePOS.GetTipoMensajeFromStr(strRespuesta) = TIPO_MENSAJE Then
        Throw New Exception("Error al crear mensaje del tipo " & TIPO_MENSAJE.ToString & " con respuesta: " & strRespuesta)
    End If
    Msg = strRespuesta
    UnParsingDelMensajeImprimir()
End Sub

Public Overrides ReadOnly Property TipoMensajeRecibido As TipoMensajeRecibidoDesdePOS
    Get
        Return TIPO_MENSAJE
    End Get
End Property

    Private Sub UnParsingDelMensajeImprimir()
        Dim ListaCampos As Dictionary(Of String, String) = ObtenerCamposMensaje(Msg)

        NroSerie = ObtenerValorCampo(ListaCampos, "NROSERIE")
        AppVer = Val(ObtenerValorCampo(ListaCampos, "APPVER"))
        TipoImpresora = Val(ObtenerValorCampo(ListaCampos, "TIPOIMPRESORA"))
        NomImpresora = ObtenerValorCampo(ListaCampos, "NOMIMPRESORA")
        ' A missing COPIAS field gives 0 copies, not an error.
        Copias = Val(ObtenerValorCampo(ListaCampos, "COPIAS"))
        DisVoucher = ObtenerValorCampo(ListaCampos, "DISVOUCHER")
    End Sub
End Class


''' <summary>
''' MENSAJE DE INICIO RECIBIDO DESDE EL POS
''' </summary>
''' <remarks></remarks>

Public Class MensajeComRespInicio
    Inherits absMensajeComRecibidoDesdePOS
    Private Msg As String = ""
    Private Const TIPO_MENSAJE As TipoMensajeRecibidoDesdePOS = TipoMensajeRecibidoDesdePOS.RespuestaInicioPOS

    ''' <summary>
    ''' Unlike the other validating subclasses, stores the frame without parsing it, so length
    ''' errors and malformed fields surface only when CargarDatosEnPOS runs.
    ''' </summary>
    Sub New(strRespuesta As String)
        If Not absMensajeComRecibidoDesdePOS.GetTipoMensajeFromStr(strRespuesta) = TIPO_MENSAJE Then
            Throw New Exception("Error al crear mensaje del tipo " & TIPO_MENSAJE.ToString & " con respuesta: " & strRespuesta)
        End If
        Msg = strRespuesta

    End Sub

    Public Overrides ReadOnly Property TipoMensajeRecibido As TipoMensajeRecibidoDesdePOS
        Get
            Return TIPO_MENSAJE
        End Get
    End Property

    ''' <summary>
    ''' Re-parses the stored frame on each call and copies six fields into the POS object.
    ''' </summary>
    Public Sub CargarDatosEnPOS(objPOS As POS)
        Dim ListaCampos As Dictionary(Of String, String) = ObtenerCamposMensaje(Msg)

        objPOS.NroSerie = ObtenerValorCampo(ListaCampos, "NROSERIE")
        ' CInt is used here instead of Val, so a missing field (empty string) or non-numeric
        ' APPVER throws InvalidCastException.
        objPOS.AppVer = CInt(ObtenerValorCampo(ListaCampos, "APPVER"))
        objPOS.EmpCod = ObtenerValorCampo(ListaCampos, "EMPCOD")
        objPOS.TermCod = ObtenerValorCampo(ListaCampos, "TERMCOD")
        objPOS.Modelo = ObtenerValorCampo(ListaCampos, "MODELO")
        objPOS.SisOp = ObtenerValorCampo(ListaCampos, "SISOP")

    End Sub
End Class

''' <summary>
''' The constructor performs no type check or parsing, so any string, including the full frame with
''' its framing and &lt;LRC&gt;, is stored and returned unchanged by ObtenerMsg.
''' </summary>
Public Class MensajeComRespParaAPI
    Inherits absMensajeComRecibidoDesdePOS

    Private Msg As String = ""
    Private Const TIPO_MENSAJE As TipoMensajeRecibidoDesdePOS = TipoMensajeRecibidoDesdePOS.RespuestaParaAPI

    Sub New(strRespuesta As String)
        Me.Msg = strRespuesta
    End Sub

    Public Overrides ReadOnly Property TipoMensajeRecibido As TipoMensajeRecibidoDesdePOS
        Get
            Return TIPO_MENSAJE
        End Get
    End Property

    Public Function ObtenerMsg() As String
        Return Me.Msg
    End Function


End Class
''' <summary>
''' Only NROSERIE is extracted, but the frame still goes through the full length check and field
''' split during construction.
''' </summary>
Public Class MensajeComPing

    Inherits absMensajeComRecibidoDesdePOS

    Private Msg As String = ""
    Private Const TIPO_MENSAJE As TipoMensajeRecibidoDesdePOS = TipoMensajeRecibidoDesdePOS.RespuestaComPing

    Public Property NroSerie As String

    Sub New(strRespuesta As String)
        If Not absMensajeComRecibidoDesdePOS.GetTipoMensajeFromStr(strRespuesta) = TIPO_MENSAJE Then
            Throw New Exception("Error al crear mensaje del tipo " & TIPO_MENSAJE.ToString & " con respuesta: " & strRespuesta)
        End If
        Msg = strRespuesta
        UnParsingDelMensajePing()
    End Sub

    Public Overrides ReadOnly Property TipoMensajeRecibido As TipoMensajeRecibidoDesdePOS
        Get
            Return TIPO_MENSAJE
        End Get
    End Property

    Private Sub UnParsingDelMensajePing()
        Dim ListaCampos As Dictionary(Of String, String) = ObtenerCamposMensaje(Msg)

        NroSerie = ObtenerValorCampo(ListaCampos, "NROSERIE")

    End Sub
End Class
