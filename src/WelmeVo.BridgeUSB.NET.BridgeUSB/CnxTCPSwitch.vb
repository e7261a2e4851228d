' Sends one request to a remote server over a TCP client and blocks until a reply arrives or a
' timeout passes. The constructor picks the framing: raw packets in HTTP mode, otherwise messages
' wrapped in STX/ETX delimiters. EnviarDatosAlSwitch connects through ConectarConSwitch, which
' loads the endpoints for _IpEnUSO and polls until connected, then sends and polls fields that
' LlegoRespuestaDeSwitch fills from the client's receive event. After connecting, _IpEnUSO records
' which endpoint answered, so the next call starts with that one. Every call opens its own
' connection and closes it once the reply has been read.
Option Strict Off
Option Explicit On

Imports log4net
Imports System.Reflection

Friend Class CnxTCPSwitch
    Private _trazaEncendida As Boolean
    ''' <summary>
    ''' ASCII STX and ETX mark the start and end of each non-HTTP message, so one received event
    ''' carries one whole reply.
    ''' </summary>
    Const SEPARADOR_INICIO As String = Chr(2)
    Const SEPARADOR_FIN As String = Chr(3)
    Private Shared ReadOnly log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' Packet count and first-arrival time are used only in HTTP mode, where a reply may come in
    ''' several pieces.
    ''' </summary>
    Private _CantPaquetesHttp As Integer = 0
    Private _TiempoArriboPrimerPaqueteHttp As DateTime
    Private _IP As String
    Private _Puerto As Integer
    Private _IP2 As String
    Private _Puerto2 As Integer = 0
    Private _SegundosTimeoutMsg As Integer 'Segundos antes de desconectar al producir timeout
    Private _SegundosTimeoutCnx As Integer 'Segundos antes de desconectar al producir timeout
    Private _EsHTTP As Boolean = False
    Private WithEvents _CnxTCP As WelmeVo.Common.TCP.Client.ITransActTCPClient
    Private _LlegoRespuesta As Boolean
    Private _StrRespuesta As String
    Private _IpEnUSO As Integer = 1 'IF 1 = IP1, IF 2 = IP2

    '*******************************************************************************************************************
    ' PROPIEDADES
    '*******************************************************************************************************************
    Public ReadOnly Property IPEnUso() As String
        Get
            ' Option Strict Off turns the number 1 or 2 into text here, so the caller sees "1" or
            ' "2".
            Return _IpEnUSO
        End Get
    End Property

    '***********************************************************************************************************************************************
    ' CONSTRUCTOR DE CLASE
    '***********************************************************************************************************************************************
    Public Sub New(ByVal IpDestino As String, ByVal PuertoDestino As Integer, ByVal IpDestino2 As String, ByVal PuertoDestino2 As Integer, ByVal IpEnuso As Integer, ByVal TipoEncriptacion As Integer, ByVal SegsTimeoutCnx As Integer, ByVal SegsTimeoutMsg As Integer, ByVal EsHTTP As Boolean, ByVal TrazaEncendida As Boolean)
        _trazaEncendida = TrazaEncendida
        _EsHTTP = EsHTTP
        _IP = IpDestino
        _Puerto = PuertoDestino
        _IP2 = IpDestino2
        _Puerto2 = PuertoDestino2
        _IpEnUSO = IpEnuso
        _SegundosTimeoutCnx = SegsTimeoutCnx
        _SegundosTimeoutMsg = SegsTimeoutMsg

        If _EsHTTP Then
            _CnxTCP = New WelmeVo.Common.TCP.Client.TCPClient(TipoEncriptacion, WelmeVo.Common.TCP.Client.ITransActTCPClient.TipoMetaDataMensajes.SinMetaData)
        Else
            ' Delimited framing is only set up here, so the non-HTTP wait loop can treat the first
            ' event as the complete reply.
            _CnxTCP = New WelmeVo.Common.TCP.Client.TCPClient(TipoEncriptacion, WelmeVo.Common.TCP.Client.ITransActTCPClient.TipoMetaDataMensajes.SeparadorInicio_SeparadorFin)
            _CnxTCP.SetMetaDataSeparadorInicioYFin(SEPARADOR_INICIO, SEPARADOR_FIN)
        End If
        _CnxTCP.SetCertificadoFromHex("")
    End Sub

    Friend Function EnviarDatosAlSwitch(strMensaje As String) As String
        ' In HTTP mode, reading stops once this many seconds have passed since the first packet,
        ' counted from the first packet rather than the latest.
        Dim SegsRefreshWaitRespuesta As Int32 = 5      'Intervalo de chequeo de refresco de respuesta
        Dim strRespuesta As String = ""
        Dim DBLTiempoInicio As DateTime

        ' LlegoRespuestaDeSwitch counts packets and stamps the first arrival into these fields,
        ' so they must start from zero on every call.
        _CantPaquetesHttp = 0
        _TiempoArriboPrimerPaqueteHttp = Nothing

        DBLTiempoInicio = Now

        If Not ConectarConSwitch(strMensaje) Then
            ' ConectarConSwitch throws its own timeout message, so this one is raised only if it
            ' returns False.
            Throw New Exception("ERROR DE CONEXION CON CON SERVIDORES (" & _IP & ":" & _Puerto & ") Y (" & _IP2 & ":" & _Puerto2 & "). EN USO(" & _IpEnUSO & ") ")
        End If

        ' Chooses the endpoint that logs and timeout messages name; the connect step has just
        ' updated _IpEnUSO to the endpoint that was reached.
        Dim ipDestinoUsado As String = _IP
        Dim PuertoDestinoUsado As Integer = _Puerto

        If _IpEnUSO = 2 Then
            ipDestinoUsado = _IP2
            PuertoDestinoUsado = _Puerto2
        End If
        If _trazaEncendida Then
            LoguearTraza("ENVIO TCP/IP: " & strMensaje)
        End If

        _CnxTCP.EnviarMensajeAlServidor(strMensaje)
        If _EsHTTP Then
            ' The HTTP reply has no end marker, so the loop ends when the server closes the
            ' connection or the packet window runs out. Whatever has been gathered by then is
            ' returned.
            While _CnxTCP.EstadoConexion = Common.TCP.Client.ITransActTCPClient.EstadoClienteConectado.ConexionEstablecida
                If _CantPaquetesHttp > 0 Then
                    ' Example: first packet at 12:00:00, so the loop exits on a check after more
                    ' than 5 whole seconds, about 12:00:06.
                    If DateDiff(DateInterval.Second, _TiempoArriboPrimerPaqueteHttp, Now) > SegsRefreshWaitRespuesta Then
                        LoguearTraza("Tiempo de demora entre paquetes excede los " & SegsRefreshWaitRespuesta & " segs, revise velocidad de conexion (POSIBLE MENSAJE INCOMPLETO). Direccion: " & ipDestinoUsado & ":" & PuertoDestinoUsado)
                        Exit While
                    End If
                ElseIf DateDiff(DateInterval.Second, DBLTiempoInicio, Now) > _SegundosTimeoutMsg Then
                    _CnxTCP.Desconectar()
                    LoguearTraza("Datos del Timeout: Segundos " & _SegundosTimeoutMsg & " segs., Direccion: " & ipDestinoUsado & ":" & PuertoDestinoUsado)
                    Throw New Exception("TIMEOUT DE RESPUESTA DE " & Trim(ipDestinoUsado).Trim.ToUpper & ":" & PuertoDestinoUsado & " AGOTADO!")
                End If
                ' A 30 ms pause keeps the wait from spinning while the event handler fills the
                ' fields.
                Threading.Thread.Sleep(30)
            End While
        Else
            ' _LlegoRespuesta is set only by LlegoRespuestaDeSwitch when the client raises
            ' evtLlegoMensajeDeServidor.
            Do While Not _LlegoRespuesta
                If DateDiff(DateInterval.Second, DBLTiempoInicio, Now) > _SegundosTimeoutMsg Then
                    _CnxTCP.Desconectar()
                    LoguearTraza("Datos del Timeout: Segundos " & _SegundosTimeoutMsg & " segs., Direccion: " & ipDestinoUsado & ":" & PuertoDestinoUsado)
                    Throw New Exception("TIMEOUT DE RESPUESTA DE " & Trim(ipDestinoUsado).Trim.ToUpper & ":" & PuertoDestinoUsado & " AGOTADO!")
                End If
                Threading.Thread.Sleep(30)
            Loop
        End If

        ' The reply is taken and the shared fields are cleared, so the next call's non-HTTP wait
        ' starts with _LlegoRespuesta False and the HTTP append starts from empty text.
        strRespuesta = _StrRespuesta
        _StrRespuesta = ""
        _LlegoRespuesta = False

        _CnxTCP.Desconectar()


        Return strRespuesta
    End Function


    ''' <summary>
    ''' HTTP packets are appended and counted. A framed message replaces the stored reply and
    ''' releases the non-HTTP wait loop in EnviarDatosAlSwitch.
    ''' </summary>
    Private Sub LlegoRespuestaDeSwitch(Mensaje As String) Handles _CnxTCP.evtLlegoMensajeDeServidor
        If _trazaEncendida Then
            LoguearTraza("RECIBO TCP/IP: " & Mensaje)
        End If
        If _EsHTTP Then
            If _CantPaquetesHttp = 0 Then _TiempoArriboPrimerPaqueteHttp = Date.Now()
            _StrRespuesta &= Mensaje
            _CantPaquetesHttp += 1
        Else
            _StrRespuesta = Mensaje
            _LlegoRespuesta = True
        End If
    End Sub

    Private Sub ErrorHandlerConexion() Handles _CnxTCP.evtOcurrioError

    End Sub

    Private Function ConectarConSwitch(strMensajeParaLog As String) As Boolean
        Dim DBLTiempoInicio As DateTime = Now
        CargarDatosConexionParaIpEnUso()
        ' The call starts the connection, and the loop below polls its state every 30 ms.
        _CnxTCP.Conectar()

        While Not _CnxTCP.EstadoConexion = Common.TCP.Client.ITransActTCPClient.EstadoClienteConectado.ConexionEstablecida
            ' With _SegundosTimeoutCnx = 10, the client is disconnected and an exception is thrown
            ' once more than 10 whole seconds have passed without a connection.
            If DateDiff(DateInterval.Second, DBLTiempoInicio, Now) > _SegundosTimeoutCnx Then
                _CnxTCP.Desconectar()
                Dim StrMensaje As String


                StrMensaje = "TIMEOUT DE CONEXION CON SERVIDORES (" & _IP & ":" & _Puerto & ") Y (" & _IP2 & ":" & _Puerto2 & ") AGOTADO!"
                ' The endpoint in use is listed first in the message.
                If _IpEnUSO = 2 Then
                    StrMensaje = "TIMEOUT DE CONEXION CON SERVIDORES (" & _IP2 & ":" & _Puerto2 & ") Y (" & _IP & ":" & _Puerto & ") AGOTADO! EN USO(" & _IpEnUSO & ")"
                End If
                LoguearTraza(StrMensaje & " .TIMEOUT: SEGUNDOS " & _SegundosTimeoutCnx & " SEGS.")
                Throw New Exception(StrMensaje)
            End If
            Threading.Thread.Sleep(30)
        End While

        If _CnxTCP.EstadoConexion = Common.TCP.Client.ITransActTCPClient.EstadoClienteConectado.ConexionEstablecida Then
            ' The address the client reports decides which endpoint is recorded. A match with the
            ' second endpoint sets 2, and anything else counts as the first.
            If _IP2 = _CnxTCP.ConexionDireccionIP AndAlso _Puerto2 = _CnxTCP.ConexionPuerto Then
                _IpEnUSO = 2
            Else
                _IpEnUSO = 1
            End If
            Return True
        Else
            Return False

        End If
    End Function

    Private Sub CargarDatosConexionParaIpEnUso()
        ' The second endpoint becomes primary only if it is configured, with non-empty text and a
        ' port above zero. Example: _IpEnUSO = 2 with _Puerto2 = 0 falls back to 1 and uses _IP.
        If _IpEnUSO = 2 AndAlso Not String.IsNullOrEmpty(_IP2) AndAlso _Puerto2 > 0 Then
            _CnxTCP.DireccionIP = _IP2
            _CnxTCP.Puerto = _Puerto2
            ' The endpoint not in use is handed to the client as its second address.
            _CnxTCP.DireccionIP2 = _IP
            _CnxTCP.Puerto2 = _Puerto
        Else
            _IpEnUSO = 1
            _CnxTCP.DireccionIP = _IP
            _CnxTCP.Puerto = _Puerto

            ' A second address is passed only when configured, so an unset second endpoint is
            ' never given to the client.
            If Not String.IsNullOrEmpty(_IP2) AndAlso _Puerto2 > 0 Then
                _CnxTCP.DireccionIP2 = _IP2
                _CnxTCP.Puerto2 = _Puerto2
            End If
        End If
    End Sub


    ''' <summary>
    ''' Loguea Mensajes
    ''' </summary>
    ''' <param name="StrMensaje">Mensajes de Texto.</param>
    ''' <remarks></remarks>
    Private Sub LoguearTraza(ByVal StrMensaje As String)
        ' Both traces and timeout details are written at Info level, so timeouts are logged even
        ' when the trace is off.
        log.Info(StrMensaje)
    End Sub
End Class
