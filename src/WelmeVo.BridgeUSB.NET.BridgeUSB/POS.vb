' Represents one payment terminal reached through a COM port that is managed by the controller
' returned by ComPOSController.GetInstance, and acts as the bridge between that terminal, a
' calling API, local printers and a remote switch reached over TCP. Conectar opens the port,
' subscribes to RecibiDatos, sends a start message and blocks until the reply sets
' RespondioInicio. After that, every incoming frame goes through RecibiDatosDesdePOS, which
' records serial data and dispatches by message type to printing, TCP forwarding, ping answers or
' storing the reply an API call is waiting for. API sends block in a polling loop until the
' receive handler sets RespondioParaAPI. The file post4bridge.dat holds registered serials and
' decides whether a failed handshake is tolerated.
Imports System.Reflection
Imports WelmeVo.BridgeUSB.NET.Impresion
Imports log4net

Public Class POS

#Region "Constantes"
    ''' <summary>
    ''' Serves two purposes: the default API wait in seconds when the caller passes zero, and the
    ''' sleep interval in milliseconds for both polling loops.
    ''' </summary>
    Const SEGUNDOS_TIMEOUT_RESPUESTA_POS As Integer = 30

#End Region

#Region "Eventos"
    ''' <summary>
    ''' Raised only after Conectar has sent the start message and the handshake wait has returned
    ''' without throwing.
    ''' </summary>
    Public Event POSConectado(ByVal POSConectado As POS)

#End Region

#Region "Propiedades"
    Public Property NroSerie As String
    Public Property AppVer As Integer
    Public Property EmpCod As String
    Public Property TermCod As String
    Public Property Modelo As String
    Public Property SisOp As String
    ''' <summary>
    ''' Refreshed after every frame for this port has been dispatched, including frames whose type
    ''' matches no case.
    ''' </summary>
    Public UltTmstKeepAlive As Date
    ''' <summary>
    ''' Reset before each API send and set by ProcesarRespuestaParaAPI; EsperarRespuestaParaAPI
    ''' loops until it becomes True.
    ''' </summary>
    Public Property RespondioParaAPI As Boolean
    ''' <summary>
    ''' Cleared only when the start handshake begins; otherwise each API reply overwrites it.
    ''' </summary>
    Private Property strRespuestaDelPOS As String
    ''' <summary>
    ''' The same controller instance is obtained for every POS, so handlers must filter frames by
    ''' port number.
    ''' </summary>
    Private WithEvents ComPOS As ComPOSController

#End Region

#Region "Declaraciones"
    Private _TrazaEncendida As Boolean
    Dim _VersionBridge As String
    Dim _Puerto As Short
    Dim _TipoEncriptacionSwitch As Integer
    Dim _SegsTimeoutCnxSwitch As Integer
    Dim _SegsTimeoutCnxPOS As Integer
    Dim _ImpresoraPorDefecto As String
    Dim _TipoImpresionDefecto As Integer
    Dim _CantidadCopiasDefecto As Integer
    Dim _MargenIzquierdoImpresora As Integer
    Dim _ComandoDeCorteImpresora As String
    Dim _SaltoDeLineaImpresora As Boolean
    ''' <summary>
    ''' Set by ProcesarRespuestaInicioPOS; EsperarRespuestaInicio polls it.
    ''' </summary>
    Dim RespondioInicio As Boolean
    ''' <summary>
    ''' Set when the terminal sends an intermediate print or forward request, telling
    ''' EsperarRespuestaParaAPI to restart its timeout clock.
    ''' </summary>
    Dim RenovarTimeoutAPI As Boolean
    ''' <summary>
    ''' Raised when Conectar fails, so the owner can reset the serial controller.
    ''' </summary>
    Public Event ReiniciarBrigeComPOSController()
    ''' <summary>
    ''' Distinct serial numbers seen in frames since this instance was created; used by
    ''' DeterminarSiPuedeEnviarMensaje.
    ''' </summary>
    Dim _nroSerieRegistrado As New List(Of String)
    ''' <summary>
    ''' Once True, EnviarInicioPOS stops sending the start message but still waits for a reply.
    ''' </summary>
    Dim _posEnEstadoError As Boolean

    Private Shared ReadOnly log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

#End Region

#Region "Constructor"
    Public Sub New(ByVal NroPuertoCom As Integer, _
                   ByVal TipoEncriptacionSwitch As Integer, _
                   ByVal SegsTimeoutCnxSwitch As Integer, _
                   ByVal SegsTimeoutCnxPOS As Integer, _
                   ByVal ImpresoraPorDefecto As String, _
                   ByVal TipoImpresionDefecto As Integer, _
                   ByVal CantidadCopiasDefecto As Integer, _
                   ByVal MargenIzquierdoImpresora As Integer, _
                   ByVal ComandoDeCorteImpresora As String, _
                   ByVal SaltoDeLineaImpresora As Boolean, _
                   ByVal TrazaEncendida As Boolean, _
                   ByVal VersionBridge As String)


        ' Runs on every construction, loading the log4net configuration from the application
        ' config.
        log4net.Config.XmlConfigurator.Configure()

        ' CShort throws an OverflowException for port numbers above 32767.
        Me._Puerto = CShort(NroPuertoCom)
        Me._TipoEncriptacionSwitch = TipoEncriptacionSwitch
        Me._SegsTimeoutCnxSwitch = SegsTimeoutCnxSwitch
        Me._SegsTimeoutCnxPOS = SegsTimeoutCnxPOS
        Me._ImpresoraPorDefecto = ImpresoraPorDefecto
        Me._TipoImpresionDefecto = TipoImpresionDefecto
        Me._CantidadCopiasDefecto = CantidadCopiasDefecto
        Me._MargenIzquierdoImpresora = MargenIzquierdoImpresora
        Me._ComandoDeCorteImpresora = ComandoDeCorteImpresora
        Me._SaltoDeLineaImpresora = SaltoDeLineaImpresora
        Me._TrazaEncendida = TrazaEncendida
        Me._VersionBridge = VersionBridge

        ' The trace flag is pushed into the controller instance, so whichever POS is constructed
        ' last decides its setting.
        Me.ComPOS = ComPOSController.GetInstance()
        Me.ComPOS.SetTrazaEncendida(Me._TrazaEncendida)
        Me._posEnEstadoError = False

    End Sub

#End Region

#Region "Propiedades"
    Public ReadOnly Property PuertoCom() As Short
        Get
            Return (Me._Puerto)
        End Get
    End Property

    ''' <summary>
    ''' This and the other write-only printer setters change defaults that ProcesarRespuestaImprimir
    ''' copies into a new printer object for each job, so they affect the next print only.
    ''' </summary>
    Public WriteOnly Property TipoImpresionDefecto() As Integer
        Set(ByVal value As Integer)
            Me._TipoImpresionDefecto = value
        End Set
    End Property

    Public WriteOnly Property CantidadCopiasDefecto() As Integer
        Set(ByVal value As Integer)
            Me._CantidadCopiasDefecto = value
        End Set
    End Property

    Public WriteOnly Property ImpresoraPorDefecto() As String
        Set(ByVal value As String)
            Me._ImpresoraPorDefecto = value
        End Set
    End Property

    Public WriteOnly Property MargenIzquierdoImpresora() As Integer
        Set(ByVal value As Integer)
            Me._MargenIzquierdoImpresora = value
        End Set
    End Property


    Public WriteOnly Property SaltoDeLineaImpresora() As Boolean
        Set(ByVal value As Boolean)
            Me._SaltoDeLineaImpresora = value
        End Set
    End Property
#End Region

#Region "Funciones"

    Public Function EstaConectado() As Boolean
        EstaConectado = ComPOS.EstaConectado(Me._Puerto)
    End Function

    ''' <summary>
    ''' The handler is attached before the start message is sent so the handshake reply can be seen.
    ''' Any exception removes it, raises ReiniciarBrigeComPOSController and returns False instead of
    ''' throwing.
    ''' </summary>
    Public Function Conectar() As Boolean
        Try
            ComPOS.Conectar(Me._Puerto)
            AddHandler ComPOS.RecibiDatos, AddressOf Me.RecibiDatosDesdePOS

            EnviarInicioPOS()

            RaiseEvent POSConectado(Me)
            Return (True)

        Catch ex As Exception
            ' VB's RemoveHandler does nothing if the handler was never attached, so this is
            ' harmless when Conectar itself failed.
            RemoveHandler ComPOS.RecibiDatos, AddressOf Me.RecibiDatosDesdePOS

            RaiseEvent ReiniciarBrigeComPOSController()
            Return (False)
        End Try
    End Function

    Public Sub Desconectar()
        If Not IsNothing(ComPOS) Then

            RemoveHandler ComPOS.RecibiDatos, AddressOf Me.RecibiDatosDesdePOS
            ComPOS.Desconectar(Me._Puerto)
        End If
    End Sub

#End Region

#Region "Envio de Datos desde API al POS"

    ''' <summary>
    ''' Both flags are cleared before sending so that neither a previous reply nor a stale renewal
    ''' ends or extends this wait. Passing zero as Timeout means 30 seconds.
    ''' </summary>
    Public Sub EnviarDesdeAPIAlPOS(ByVal strMensaje As String, ByVal Timeout As Integer)
        Try
            Dim MsgAEnviarComPOS As New MensajeComEnvioDesdeAPI(strMensaje)
            Me.RespondioParaAPI = False
            Me.RenovarTimeoutAPI = False
            EnviarleDatosAlPOS(MsgAEnviarComPOS, True)

            Me.EsperarRespuestaParaAPI(Timeout)

        Catch ex As Exception
            Throw (ex)
        End Try
    End Sub


    ''' <summary>
    ''' When the wait fails, DeterminarSiPuedeEnviarMensaje decides the outcome. If it returns
    ''' False, the port is closed and the exception reaches Conectar, which returns False. If it
    ''' returns True, the error is swallowed, _posEnEstadoError is set and Conectar continues as
    ''' connected.
    ''' </summary>
    Private Sub EnviarInicioPOS()
        Try


            Me.strRespuestaDelPOS = ""

            Dim MsgAEnviarComPOS As New MensajeComInicioPOS(_VersionBridge)
            Me.RespondioInicio = False
            If Not _posEnEstadoError = True Then

                EnviarleDatosAlPOS(MsgAEnviarComPOS, False)
            End If


            Me.EsperarRespuestaInicio()

        Catch ex As Exception


            If Not DeterminarSiPuedeEnviarMensaje() Then
                If Not IsNothing(Me.ComPOS) Then
                    Me.Desconectar()
                End If
                Throw (ex)
            End If


            _posEnEstadoError = True

        End Try
    End Sub

    ''' <summary>
    ''' Busy-waits with short sleeps. With _SegsTimeoutCnxPOS = 10 it throws once more than 10
    ''' seconds have passed; an elapsed time of exactly 10 seconds still loops.
    ''' </summary>
    Private Sub EsperarRespuestaInicio()
        Dim TimeStart As Date = Now
        While (Me.RespondioInicio = False)

            If (Now - TimeStart).TotalSeconds > Me._SegsTimeoutCnxPOS Then
                Throw New Exception("Tiempo de espera agotado para conexion con POS!")
            End If

            ' Thread.Sleep takes milliseconds, so this loop checks every 30 ms even though the
            ' constant is named in seconds. The timeout itself is measured in seconds from
            ' TimeStart.
            Threading.Thread.Sleep(SEGUNDOS_TIMEOUT_RESPUESTA_POS)
        End While

    End Sub

    ''' <summary>
    ''' A negative Timeout makes the elapsed check true on the first pass, so it throws at once
    ''' unless a reply has already arrived.
    ''' </summary>
    Private Sub EsperarRespuestaParaAPI(ByVal Timeout As Integer)
        If Timeout = 0 Then
            Timeout = SEGUNDOS_TIMEOUT_RESPUESTA_POS
        End If

        Dim TimeStart As Date = Now
        While (Me.RespondioParaAPI = False)

            If (Now - TimeStart).TotalSeconds > Timeout Then
                Throw New Exception("Tiempo de espera agotado para conexion con POS!")
            End If

            ' The timeout measures silence since the last intermediate request, not total time.
            ' With Timeout 30 and a print request at 25 s, the final reply may still arrive until
            ' about 55 s.
            If (Me.RespondioParaAPI = False) And (Me.RenovarTimeoutAPI) Then
                TimeStart = Now
                Me.RenovarTimeoutAPI = False
            End If

            Threading.Thread.Sleep(SEGUNDOS_TIMEOUT_RESPUESTA_POS)
        End While

    End Sub

    ''' <summary>
    ''' RequiereRespuesta is forwarded unchanged to the controller; only the start message is sent
    ''' with False.
    ''' </summary>
    Private Sub EnviarleDatosAlPOS(ByVal MsgAEnviarAlPOS As absMensajeComEnvioAlPOS, ByVal RequiereRespuesta As Boolean)
        Me.ComPOS.EnviarDatos(Me._Puerto, MsgAEnviarAlPOS.ObtenerMensajePOS, RequiereRespuesta)
    End Sub
#End Region

#Region "Envio de Datos desde el POS al API"
    ''' <summary>
    ''' Returns the stored string typed as Object.
    ''' </summary>
    Public Function ObtenerRespuestaDelPOS() As Object
        ObtenerRespuestaDelPOS = Me.strRespuestaDelPOS
    End Function

#End Region

#Region "Recibo de Datos desde el POS"
    ''' <summary>
    ''' Serial data is extracted from the raw frame before it is parsed, so NroSerie is already
    ''' updated when a handler such as the ping one runs.
    ''' </summary>
    Private Sub RecibiDatosDesdePOS(ByVal oPuerto As Short, ByVal strDatosRecibidosDesdePOS As String)
        If oPuerto <> Me._Puerto Then
            Exit Sub
        End If

        ExtraerNroSerie(strDatosRecibidosDesdePOS)

        Dim MsgComPOS As absMensajeComRecibidoDesdePOS = absMensajeComRecibidoDesdePOS.ConstruirMensajeRecibido(strDatosRecibidosDesdePOS)

        Select Case MsgComPOS.TipoMensajeRecibido
            Case absMensajeComRecibidoDesdePOS.TipoMensajeRecibidoDesdePOS.RespuestaInicioPOS
                Me.ProcesarRespuestaInicioPOS(MsgComPOS)

            Case absMensajeComRecibidoDesdePOS.TipoMensajeRecibidoDesdePOS.RespuestaParaImprimir
                ' The renewal is set before processing, so the waiting API call gets more time
                ' while this bridge prints.
                Me.RenovarTimeoutAPI = True
                Me.ProcesarRespuestaImprimir(MsgComPOS)

            Case absMensajeComRecibidoDesdePOS.TipoMensajeRecibidoDesdePOS.RespuestaParaReenviarPorETH
                ' The renewal is set before the switch round-trip, which can take up to the switch
                ' timeout.
                Me.RenovarTimeoutAPI = True
                Me.ProcesarRespuestaReeenvioPorEthernet(MsgComPOS)

            Case absMensajeComRecibidoDesdePOS.TipoMensajeRecibidoDesdePOS.RespuestaParaReenviarPorETHHttp
                ' The HTTP variant uses the same handler; EnviarDatosAlSwitch tells the two apart
                ' by message type.
                Me.RenovarTimeoutAPI = True
                Me.ProcesarRespuestaReeenvioPorEthernet(MsgComPOS)

            Case absMensajeComRecibidoDesdePOS.TipoMensajeRecibidoDesdePOS.RespuestaParaAPI
                Me.ProcesarRespuestaParaAPI(MsgComPOS)

            Case absMensajeComRecibidoDesdePOS.TipoMensajeRecibidoDesdePOS.RespuestaComPing
                Me.ProcesarSolicitudPing(MsgComPOS)

        End Select

        Me.UltTmstKeepAlive = Now()

    End Sub

    ''' <summary>
    ''' Answers 0 when the requested serial equals the NroSerie last taken from a frame or from
    ''' post4bridge.dat, and 1 otherwise, including when NroSerie is still Nothing.
    ''' </summary>
    Private Sub ProcesarSolicitudPing(ByVal objMsg As Object)
        Dim strNroSerieAPreguntar As String = CType(objMsg, MensajeComPing).NroSerie
        Dim MsgAEnviarAlPos As MensajeComPingPos = Nothing

        If (Me.NroSerie = strNroSerieAPreguntar) Then
            MsgAEnviarAlPos = New MensajeComPingPos(0)
        Else
            MsgAEnviarAlPos = New MensajeComPingPos(1)
        End If

        EnviarleDatosAlPOS(MsgAEnviarAlPos, True)

    End Sub

    ''' <summary>
    ''' The reply text is stored before the flag is set, so the waiting loop never sees the flag
    ''' without the text.
    ''' </summary>
    Private Sub ProcesarRespuestaParaAPI(ByVal objMsg As MensajeComRespParaAPI)

        Me.strRespuestaDelPOS = objMsg.ObtenerMsg()
        Me.RespondioParaAPI = True
    End Sub

    ''' <summary>
    ''' The terminal data is loaded into this POS before the flag releases EsperarRespuestaInicio,
    ''' so it is available when POSConectado fires.
    ''' </summary>
    Private Sub ProcesarRespuestaInicioPOS(ByVal objMsg As MensajeComRespInicio)
        objMsg.CargarDatosEnPOS(Me)
        Me.RespondioInicio = True
    End Sub

    ''' <summary>
    ''' The terminal always gets a result. A blank address or a port whose Val is 0 produces code 1
    ''' with the upper-cased message; success sends code 0 with the switch reply and the IP index
    ''' that was used.
    ''' </summary>
    Private Sub ProcesarRespuestaReeenvioPorEthernet(ByVal objMsg As MensajeComRespReenviarETH)
        Dim CodRetornoOk As Integer = 0
        Dim CodRetornoError As Integer = 1

        Try
            If Trim(objMsg.DireccionDestinatario) = "" Then
                Throw New Exception("IP Destino es obligatoria!".ToUpper)
            End If

            If Val(objMsg.PuertoDestinatario) = 0 Then
                Throw New Exception("Puerto Destino es obligatorio!".ToUpper)
            End If

            Dim RespuestaDelSwitch As String = ""
            ' Starts at 1 and is overwritten ByRef with the switch connection's IPEnUso after a
            ' successful send.
            Dim IpConectada As Integer = 1
            RespuestaDelSwitch = Me.EnviarDatosAlSwitch(objMsg, IpConectada)

            Dim RespuestaAEnviarAlPOS As New MensajeComResultReenviarETHPOS(CodRetornoOk, "", RespuestaDelSwitch, IpConectada)
            EnviarleDatosAlPOS(RespuestaAEnviarAlPOS, True)

        Catch ex As Exception

            Me.LoguearError(ex, "Error Procesando Reenvio por Ethernet: " & ex.Message)

            Dim RespuestaAEnviarAlPOS As New MensajeComResultReenviarETHPOS(CodRetornoError, ex.Message.ToUpper, "", 1)
            EnviarleDatosAlPOS(RespuestaAEnviarAlPOS, True)
        End Try
    End Sub

    ''' <summary>
    ''' A new printer object is built per job from the current defaults. Success sends code 0; any
    ''' exception is logged and sent back as code 1 with the upper-cased message.
    ''' </summary>
    Private Sub ProcesarRespuestaImprimir(ByVal objMsg As MensajeComRespImprimir)
        Dim CodRetornoOk As Integer = 0
        Dim CodRetornoError As Integer = 1

        Try

            Dim Impresora As New Global.WelmeVo.BridgeUSB.NET.Impresion.ImpresionImp

            Impresora.ImpresoraPorDefecto = _ImpresoraPorDefecto
            Impresora.TipoImpresoraPorDefecto = _TipoImpresionDefecto
            Impresora.CantidadCopiasPorDefecto = _CantidadCopiasDefecto
            Impresora.MargenIzquierdo = _MargenIzquierdoImpresora
            Impresora.ComandoDeCorte = _ComandoDeCorteImpresora
            Impresora.SaltoDeLinea = _SaltoDeLineaImpresora

            Impresora.Imprimir(objMsg.TipoImpresora, objMsg.NomImpresora, objMsg.Copias, objMsg.DisVoucher)

            Dim RespuestaAEnviarAlPOS As New MensajeComResultImprimirPOS(CodRetornoOk, "")
            EnviarleDatosAlPOS(RespuestaAEnviarAlPOS, True)

        Catch ex As Exception

            Me.LoguearError(ex, "Error Imprimiendo: " & ex.Message)

            Dim RespuestaAEnviarAlPOS As New MensajeComResultImprimirPOS(CodRetornoError, ex.Message.ToUpper)
            EnviarleDatosAlPOS(RespuestaAEnviarAlPOS, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions are logged here and rethrown, so the caller turns them into an error reply to the
    ''' terminal.
    ''' </summary>
    Private Function EnviarDatosAlSwitch(ByVal objMsg As MensajeComRespReenviarETH, ByRef IpEnUso As Integer) As String
        Try
            Dim RespDesdeSwitch As String = ""
            ' EsHTTP is True only for the HTTP forwarding variant.
            Dim EsHTTP As Boolean = (objMsg.TipoMensajeRecibido = absMensajeComRecibidoDesdePOS.TipoMensajeRecibidoDesdePOS.RespuestaParaReenviarPorETHHttp)
            ' IIf returns Object, hence the later CInt. Timeout example: configured 0 and message
            ' 0 gives 15 s; configured 20 and message 40 gives 40 s.
            Dim TimeoutSegundos As Object = IIf(Me._SegsTimeoutCnxSwitch > 0, Me._SegsTimeoutCnxSwitch, 15)
            ' The connect timeout is 10 s unless the message supplies a positive value.
            Dim TimeoutCnxSegundos As Integer = 10
            Dim tipoIP As Integer = 1

            ' Only a requested value of 2 selects the second address type; anything else uses 1.
            If objMsg.IpEnUso = 2 Then
                tipoIP = 2
            End If
            If objMsg.TimeoutSegundos > 0 Then
                TimeoutSegundos = objMsg.TimeoutSegundos
            End If
            If objMsg.TimeoutCnxSegundos > 0 Then
                TimeoutCnxSegundos = objMsg.TimeoutCnxSegundos
            End If

            Dim CnxTCP As New CnxTCPSwitch(objMsg.DireccionDestinatario, objMsg.PuertoDestinatario, objMsg.DireccionDestinatario2, objMsg.PuertoDestinatario2, tipoIP, Me._TipoEncriptacionSwitch, TimeoutCnxSegundos, CInt(TimeoutSegundos), EsHTTP, Me._TrazaEncendida)
            RespDesdeSwitch = CnxTCP.EnviarDatosAlSwitch(objMsg.MensajeEthernet)
            IpEnUso = CInt(CnxTCP.IPEnUso)

            Return (RespDesdeSwitch)

        Catch ex As Exception
            Me.LoguearError(ex, "Error Enviando Datos al Switch: " & ex.Message)

            Throw (ex)
        End Try
    End Function

    Private helper As HelperMensajeria = New HelperMensajeria()
    ''' <summary>
    ''' Frames containing PINRQC or lacking a NROSERIE field leave all state untouched. Any
    ''' exception, such as a non-numeric APPVER in CInt, is logged and swallowed, and fields
    ''' assigned before the failure stay set.
    ''' </summary>
    Private Sub ExtraerNroSerie(msg As String)
        Try
            If msg.Contains("PINRQC") Then Return

            Dim diccionarioCamposMensaje As Dictionary(Of String, String) = helper.ObtenerCamposMensaje(msg)

            If helper.ExisteCampoEnLista(diccionarioCamposMensaje, "NROSERIE") Then
                Dim enc As Boolean = False
                Dim valorNroSerie As String = helper.ObtenerValorCampo(diccionarioCamposMensaje, "NROSERIE")
                ' Linear scan with ordinal Equals to keep the list free of duplicates.
                For Each n As String In Me._nroSerieRegistrado
                    If n.Equals(valorNroSerie) Then
                        enc = True
                    End If
                Next
                If Not enc Then
                    Me._nroSerieRegistrado.Add(valorNroSerie)
                End If

                Me.NroSerie = valorNroSerie
                If helper.ExisteCampoEnLista(diccionarioCamposMensaje, "EMPCOD") Then _
                    Me.EmpCod = helper.ObtenerValorCampo(diccionarioCamposMensaje, "EMPCOD")
                If helper.ExisteCampoEnLista(diccionarioCamposMensaje, "TERMCOD") Then _
                    Me.TermCod = helper.ObtenerValorCampo(diccionarioCamposMensaje, "TERMCOD")
                If helper.ExisteCampoEnLista(diccionarioCamposMensaje, "APPVER") Then _
                    Me.AppVer = CInt(helper.ObtenerValorCampo(diccionarioCamposMensaje, "APPVER"))
                If helper.ExisteCampoEnLista(diccionarioCamposMensaje, "MODELO") Then _
                    Me.Modelo = helper.ObtenerValorCampo(diccionarioCamposMensaje, "MODELO")
                If helper.ExisteCampoEnLista(diccionarioCamposMensaje, "SISOP") Then _
                    Me.SisOp = helper.ObtenerValorCampo(diccionarioCamposMensaje, "SISOP")

                Dim line As String = ""
                For Each n As String In _nroSerieRegistrado
                    ' Each line uses the current EmpCod, TermCod and Modelo, not those that
                    ' arrived with that serial. For example, "A|E1|T1|M1" followed by a new serial
                    ' B with E2 gives the lines A|E2|T2|M2 and B|E2|T2|M2.
                    line += n + "|" + EmpCod + "|" + TermCod + "|" + Modelo + vbNewLine
                Next

                ' The file is written only when it does not exist, so its first content persists
                ' across later frames and restarts.
                If (Not (System.IO.File.Exists(fichero))) Then System.IO.File.WriteAllText(fichero, line)

            End If


        Catch ex As Exception
            LoguearTraza("ERROR DETERMINANDO NRO SERIE DURANTE LOGIN. " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The path is built from the application base directory when the instance is created, before
    ''' the constructor body runs.
    ''' </summary>
    Dim fichero As String = System.AppDomain.CurrentDomain.BaseDirectory & "post4bridge.dat"
    ''' <summary>
    ''' Reads the first line of post4bridge.dat, loads serial, company, terminal and model into the
    ''' properties, and returns True only if that serial was also seen in a frame during this
    ''' instance's lifetime. A missing or empty file returns False, and so does a line with fewer
    ''' than four fields, whose index error is caught and logged.
    ''' </summary>
    Private Function DeterminarSiPuedeEnviarMensaje() As Boolean

        Dim result As Boolean = False

        Try
            If (System.IO.File.Exists(fichero)) Then

                Dim contenido As String = System.IO.File.ReadAllText(fichero)

                If (Not String.IsNullOrEmpty(contenido)) Then
                    Dim line As String = System.IO.File.ReadAllText(System.AppDomain.CurrentDomain.BaseDirectory & "post4bridge.dat").Split(vbNewLine)(0)

                    Dim linesplit As String() = line.Split("|")

                    Me.NroSerie = linesplit(0)
                    Me.EmpCod = linesplit(1)
                    Me.TermCod = linesplit(2)
                    Me.Modelo = linesplit(3)

                    result = Me.BuscarNroSerieRegistrado(Me.NroSerie)

                End If


            End If
        Catch ex As Exception
            LoguearTraza("ERROR DETERMINANDO SE ES POSIBLE ENVIAR MENSAJE. " & ex.Message)
            result = False
        End Try


        Return result

    End Function

    ''' <summary>
    ''' Ordinal, case-sensitive comparison; an empty list returns False.
    ''' </summary>
    Private Function BuscarNroSerieRegistrado(NroSerieRegistrado As String) As Boolean

        For Each n As String In Me._nroSerieRegistrado
            If n.Equals(NroSerieRegistrado) Then
                Return True
            End If
        Next

        Return False
    End Function


    ''' <summary>
    ''' Logs at Error level with the exception attached.
    ''' </summary>
    Private Sub LoguearError(ex As Exception, StrMensaje As String)
        log.Error(StrMensaje, ex)

    End Sub

    ''' <summary>
    ''' Logs at Info level without an exception.
    ''' </summary>
    Private Sub LoguearTraza(StrMensaje As String)
        log.Info(StrMensaje)

    End Sub
#End Region

End Class
