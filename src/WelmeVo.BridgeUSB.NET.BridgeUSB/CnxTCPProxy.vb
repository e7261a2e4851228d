Imports log4net
Imports System.Reflection
Imports WelmeVo.BridgeUSB.NET.Interface.IBridgeUSB
Imports WelmeVo.Common.TCP.Client

''' <summary>
''' The bridge's link to a bridge proxy. It keeps a TCP connection to the proxy (the client
''' reconnects on its own), answers each DTOProxyMensaje with the bridge's reply, and sends the
''' connected terminals as a DTOProxyActualizacionEstadoBridge when the proxy asks for them and
''' whenever a terminal connects or goes. Messages are XML framed between Chr(2) and Chr(3).
''' </summary>
Friend Class CnxTCPProxy
    ''' <summary>
    ''' STX and ETX delimit each message on the proxy link.
    ''' </summary>
    Const SEPARADOR_INICIO As String = Chr(2)
    Const SEPARADOR_FIN As String = Chr(3)
    Const ESTADO_CONECTADO As String = "CONECTADO"
    Const ESTADO_DESCONECTADO As String = "DESCONECTADO"
    Private Shared ReadOnly log As ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' When true, every connection change and every message sent or received is logged at Info
    ''' level.
    ''' </summary>
    Private _trazaEncendida As Boolean
    Private _IP As String
    Private _Puerto As Integer
    ''' <summary>
    ''' Starts as disconnected and follows the client's connection events; it decides whether
    ''' terminal changes are pushed to the proxy.
    ''' </summary>
    Private _Estado As String = ESTADO_DESCONECTADO
    Private WithEvents _Bridge As IBridgeUSB
    Private WithEvents _CnxTCP As ITransActTCPClient

    Public Sub New(ByVal IpProxy As String, ByVal PuertoProxy As Integer, ByVal Bridge As IBridgeUSB, ByVal TrazaEncendida As Boolean)
        _IP = IpProxy
        _Puerto = PuertoProxy
        _Bridge = Bridge
        _trazaEncendida = TrazaEncendida

        ' Plain text, framed by the start and end separators set on the next line.
        _CnxTCP = New TCPClient(ITransActTCPClient.TipoEncriptacion.TextoPlano, ITransActTCPClient.TipoMetaDataMensajes.SeparadorInicio_SeparadorFin)
        _CnxTCP.SetMetaDataSeparadorInicioYFin(SEPARADOR_INICIO, SEPARADOR_FIN)
        _CnxTCP.DireccionIP = IpProxy
        _CnxTCP.Puerto = PuertoProxy
        ' Connecting in the constructor starts the link as soon as the object exists.
        _CnxTCP.Conectar()
    End Sub

    Public Sub Detener()
        _CnxTCP.Desconectar()
        ' The state is set and reported here directly, without waiting for a connection event.
        _Estado = ESTADO_DESCONECTADO
        _Bridge.NotificarCambioEstadoProxy(_Estado, _IP, _Puerto)
    End Sub

    Private Sub CambioEstadoConexion(ByVal DireccionIP As String, ByVal Puerto As String, ByVal Estado As ITransActTCPClient.EstadoClienteConectado, ByVal Descripcion As String) Handles _CnxTCP.evtCambioEstadoConexion_v001
        ' Any state other than ConexionEstablecida counts as disconnected.
        _Estado = If(Estado = ITransActTCPClient.EstadoClienteConectado.ConexionEstablecida, ESTADO_CONECTADO, ESTADO_DESCONECTADO)
        If _trazaEncendida Then LoguearTraza("PROXY " & DireccionIP & ":" & Puerto & " " & Estado.ToString)
        ' Reports the configured address and port, not the ones carried by the event.
        _Bridge.NotificarCambioEstadoProxy(_Estado, _IP, _Puerto)
    End Sub

    Private Sub SolicitaronEstado() Handles _Bridge.SolicitarProxyEstadoConexion
        ' Answers the bridge's query with the last known state, without touching the connection.
        _Bridge.NotificarCambioEstadoProxy(_Estado, _IP, _Puerto)
    End Sub

    Private Sub CambioListaPOS(Emp As String, Trm As String, Modelo As String, NroSerie As String) Handles _Bridge.PosConectado, _Bridge.POSDesconectado
        ' While disconnected the change is dropped; the proxy gets the full list when it asks for
        ' it.
        If _Estado = ESTADO_CONECTADO Then EnviarEstadoBridge()
    End Sub

    ''' <summary>
    ''' A DTOProxyActualizacionEstadoBridge from the proxy asks for the terminal list; a
    ''' DTOProxyMensaje is a request for a terminal, answered on a pool thread so a slow terminal
    ''' does not hold up the link.
    ''' </summary>
    Private Sub LlegoMensajeDeProxy(Mensaje As String) Handles _CnxTCP.evtLlegoMensajeDeServidor
        If _trazaEncendida Then LoguearTraza("RECIBO PROXY: " & Mensaje)
        Try
            If Mensaje.Contains("<DTOProxyActualizacionEstadoBridge") Then
                ' The request carries nothing used here; the full current list is sent back.
                EnviarEstadoBridge()
            ElseIf Mensaje.Contains("<DTOProxyMensaje") Then
                Dim Pedido As New DTOProxyMensaje
                DTOProxyMensaje.DTOFromXml(Mensaje, Pedido)
                ' Each request runs on its own pool thread, so replies can leave in a different
                ' order from the requests; EmpCod and TermCod on the reply identify it.
                Threading.ThreadPool.QueueUserWorkItem(Sub() ResponderPedido(Pedido))
            End If
        Catch ex As Exception
            log.Error("Error procesando mensaje del proxy: " & ex.Message, ex)
        End Try
    End Sub

    Private Sub ResponderPedido(ByVal Pedido As DTOProxyMensaje)
        ' EmpCod, TermCod and Timeout are copied so the proxy can match the reply to its request.
        Dim Respuesta As New DTOProxyMensaje With {.EmpCod = Pedido.EmpCod, .TermCod = Pedido.TermCod, .Timeout = Pedido.Timeout}
        Try
            Respuesta.Mensaje = _Bridge.EnviarDatosAlPOS(Pedido.EmpCod, Pedido.TermCod, Pedido.Mensaje, Pedido.Timeout)
        Catch ex As Exception
            ' A failure is sent back as the exception's message with EsException set, so the proxy
            ' still gets an answer.
            Respuesta.Mensaje = ex.Message
            Respuesta.EsException = True
        End Try
        Enviar(DTOProxyMensaje.DTOToXml(Respuesta))
    End Sub

    Private Sub EnviarEstadoBridge()
        Dim Estado As New DTOProxyActualizacionEstadoBridge
        Try
            ' If reading the rows fails partway, the terminals collected so far are still sent.
            For Each Fila As DataRow In _Bridge.ListaDePOSConectados.Rows
                Estado.ListaPOS.Add(New DTOProxyPOS With {.EmpCod = Fila("Empresa").ToString, .TermCod = Fila("Terminal").ToString})
            Next
        Catch ex As Exception
            log.Error("Error obteniendo POS conectados: " & ex.Message, ex)
        End Try
        Enviar(DTOProxyActualizacionEstadoBridge.DTOToXml(Estado))
    End Sub

    Private Sub Enviar(ByVal Mensaje As String)
        Try
            If _trazaEncendida Then LoguearTraza("ENVIO PROXY: " & Mensaje)
            ' Send failures are only logged; the message is not retried.
            _CnxTCP.EnviarMensajeAlServidor(Mensaje)
        Catch ex As Exception
            log.Error("Error enviando mensaje al proxy: " & ex.Message, ex)
        End Try
    End Sub

    Private Sub LoguearTraza(ByVal StrMensaje As String)
        log.Info(StrMensaje)
    End Sub
End Class
