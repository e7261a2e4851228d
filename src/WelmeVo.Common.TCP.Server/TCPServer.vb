' Implements the TCP server. IniciarServidor starts the client pool, a connection-request queue
' and a listener thread that accepts sockets and enqueues them. The queue's consumer turns each
' socket into a connection object, which then joins the pool. Pool events are re-raised to
' callers, but message and error events are dropped while the server is stopped; internal failures
' travel through the same error event with id -1. _Detenido, guarded by _LockDetener for start,
' stop and send, is the shared run flag that the listener thread and the event handlers also read.
' Certificate and framing must be set before connections arrive, because each connection is
' validated and built only when it is dequeued.
Imports WelmeVo.Common.TCP.Conexion
Imports WelmeVo.Common.TCP.FormateadorMensajes
Imports WelmeVo.Common.TAD
Imports System.Net.Sockets

Public Class TCPServer
    Implements ITransActTCPServer


#Region "CONSTANTES"

    ''' <summary>
    ''' Used as the IP argument of internally raised errors and as the prefix of the request queue's
    ''' name.
    ''' </summary>
    Private Const NOMBRE_SERVIDOR_PARA_LOGS As String = "TCP-SERVER"

    ''' <summary>
    ''' Defaults copied into the fields below. They reach the queue and pool only when
    ''' SetearConfiguracion runs, but every new connection always receives the current field values.
    ''' </summary>
    Private Const DEFAULT_INTERVALO_MILISEGUNDOS_CONSUMIR_COLA_SOLICITUD_CONEXION As Integer = 10
    Private Const DEFAULT_CANTIDAD_MAXIMA_SOLICITUDES_EN_COLA_CONEXION As Integer = 1000

    Private Const DEFAULT_INTERVALO_MILISEGUNDOS_CONSUMO_COLAS As Integer = 5
    Private Const DEFAULT_CANTIDAD_TOPE_COLAS As Integer = 1000

#End Region

#Region "ATRIBUTOS"

    'CONFIGURACION SERVER
    Private _MilisegundosIntervaloConsumoColaConexion As Integer = DEFAULT_INTERVALO_MILISEGUNDOS_CONSUMIR_COLA_SOLICITUD_CONEXION
    Private _CantTopeEnColaConexion As Integer = DEFAULT_CANTIDAD_MAXIMA_SOLICITUDES_EN_COLA_CONEXION
    Private _MilisegundosConsumoColas As Integer = DEFAULT_INTERVALO_MILISEGUNDOS_CONSUMO_COLAS
    Private _CantMaxEnColas As Integer = DEFAULT_CANTIDAD_TOPE_COLAS
    Private _DesactivarMultiThreading As Boolean = False

    'CONFIGURACION CONEXION
    Private _FormateadorMsgSeteado As Boolean = False
    ''' <summary>
    ''' Filled only by the SetMetaData setter that matches _TipoMetaDataMensaje, and read when each
    ''' connection's formatter is built.
    ''' </summary>
    Private _SeparadorInicioMensaje As String
    Private _SeparadorFinMensaje As String
    Private _CantCaracteresLargo As Integer
    Private _TipoEncriptacion As ITransActTCPServer.TipoEncriptacion
    Private _TipoMetaDataMensaje As ITransActTCPServer.TipoMetaDataMensajes

    Private _Puerto As Integer
    Private _Certificado As CertificadoSSL

    Private _ServidorTCP As TcpListener

    Private _ThreadEsperarClientesNuevos As Threading.Thread
    ''' <summary>
    ''' Starts True so the first IniciarServidor proceeds. The listener thread and the event
    ''' handlers read it without taking the lock.
    ''' </summary>
    Private _Detenido As Boolean = True

    Private WithEvents _PoolClientes As PoolClientesConectados
    Private WithEvents _ColaSolicitudesConexion As ColaAutomatica

    ''' <summary>
    ''' Serializes start, stop and sends, so a send can never overlap a stop.
    ''' </summary>
    Private _LockDetener As New Object

#End Region

#Region "EVENTOS"

    'Se lanza cuando algun cliente conectado cambia de estado (conectado/desconectado)
    Public Event evtClienteConectado_CambioEstado(ByVal IdConexion As Integer, _
                                                  ByVal DireccionIp As String, _
                                                  ByVal Estado As ITransActTCPServer.EstadoClienteConectado) Implements ITransActTCPServer.evtClienteConectado_CambioEstado

    'Se lanza cuando llega un mensaje de un cliente
    Public Event evtLlegoMensajeDeCliente(ByVal IdConexion As Integer, _
                                          ByVal DireccionIp As String, _
                                          ByVal Mensaje As String, _
                                          ByVal Cantidad As Integer) Implements ITransActTCPServer.evtLlegoMensajeDeCliente

    'Se lanza cuando ocurre un error
    Public Event evtOcurrioError(ByVal IdConexion As Integer, ByVal DireccionIp As String, ByVal MensajeDeError As String) Implements ITransActTCPServer.evtOcurrioError
#End Region

#Region "CONSTRUCTORES"

    ''' <summary>
    ''' The pool and queue are created here but not started, so nothing listens until
    ''' IniciarServidor.
    ''' </summary>
    Public Sub New(ByVal PuertoServer As Integer, ByVal TipoEncriptacion As ITransActTCPServer.TipoEncriptacion, ByVal TipoMetaDataMensajes As ITransActTCPServer.TipoMetaDataMensajes)
        _Detenido = True
        _Puerto = PuertoServer
        _TipoEncriptacion = TipoEncriptacion
        _TipoMetaDataMensaje = TipoMetaDataMensajes
        ConstruirPoolClientes()
        ConstruirColaSolicitudesConexion()
    End Sub

#End Region

#Region "SETTERS"

    ''' <summary>
    ''' May be called at any time. The queue and pool are reconfigured immediately, and later
    ''' connections take the new values when they are built.
    ''' </summary>
    Public Sub SetearConfiguracion(ByVal DesactivarMultiThreading As Boolean, _
                                   ByVal MilisegundosIntervaloConsumoColaConexion As Integer, _
                                   ByVal CantTopeEnColaConexion As Integer, _
                                   ByVal MilisegundosConsumoColas As Integer, _
                                   ByVal CantMaxEnColas As Integer)

        _DesactivarMultiThreading = DesactivarMultiThreading

        _MilisegundosIntervaloConsumoColaConexion = MilisegundosIntervaloConsumoColaConexion
        _CantTopeEnColaConexion = CantTopeEnColaConexion
        _MilisegundosConsumoColas = MilisegundosConsumoColas
        _CantMaxEnColas = CantMaxEnColas

        CargarConfiguracionColas()

    End Sub

    ''' <summary>
    ''' If the queue is missing, the pool is skipped as well. The queue name gets the current time
    ''' appended, so each call produces a different name.
    ''' </summary>
    Private Sub CargarConfiguracionColas()
        If _ColaSolicitudesConexion Is Nothing Then Exit Sub
        _ColaSolicitudesConexion.SetearConfiguracion(NOMBRE_SERVIDOR_PARA_LOGS & Now.ToString, _DesactivarMultiThreading, _MilisegundosIntervaloConsumoColaConexion, _CantTopeEnColaConexion)
        If _PoolClientes Is Nothing Then Exit Sub
        _PoolClientes.SetearConfiguracion(_DesactivarMultiThreading, _MilisegundosConsumoColas, _CantMaxEnColas)
    End Sub

    Private Sub ConstruirPoolClientes()
        _PoolClientes = New PoolClientesConectados()
    End Sub

    Private Sub ConstruirColaSolicitudesConexion()
        _ColaSolicitudesConexion = New ColaAutomatica()
    End Sub

    ''' <summary>
    ''' The queue is started before the listener, so sockets enqueued by the accept thread already
    ''' have a running consumer.
    ''' </summary>
    Private Sub ConstruirThreadEsperaCliente()

        Try

            If IsNothing(_ColaSolicitudesConexion) = False Then _ColaSolicitudesConexion.Iniciar()

            _ServidorTCP = New TcpListener(Net.IPAddress.Any, _Puerto)
            _ServidorTCP.Start()

            _ThreadEsperarClientesNuevos = New Threading.Thread(AddressOf EsperarClientesNuevos)
            _ThreadEsperarClientesNuevos.Name = "TCP-SERVER - ESPERA CONEXIONES"
            _ThreadEsperarClientesNuevos.Start()

        Catch ex As Exception
            LoguearErrorDeServidor("ERROR EN SERVIDOR AL ACEPTAR CONEXION ENTRANTE | ERROR=" & ex.Message & " | " & ex.GetBaseException.Message)
            ' Without a listener (e.g. the port is in use) the server is stopped again, so a
            ' later IniciarServidor retries.
            DetenerServidor()
        End Try

    End Sub

    ''' <summary>
    ''' Stopping the listener first makes the blocked AcceptTcpClient throw, which lets
    ''' EsperarClientesNuevos see _Detenido and leave its loop.
    ''' </summary>
    Private Sub DestruirThreadEsperaCliente()

        If IsNothing(_ServidorTCP) = False Then _ServidorTCP.Stop()

        If IsNothing(_ThreadEsperarClientesNuevos) = False Then

            ' 5000 sleeps of at least 1 ms each, so the thread gets roughly five seconds or more
            ' to end before it is aborted.
            Dim ContadorParaFinalizarThread As Integer = 5000
            While _ThreadEsperarClientesNuevos.ThreadState <> Threading.ThreadState.Stopped AndAlso ContadorParaFinalizarThread > 0
                Threading.Thread.Sleep(1)
                ContadorParaFinalizarThread -= 1
            End While

            If _ThreadEsperarClientesNuevos.ThreadState <> Threading.ThreadState.Stopped Then
                _ThreadEsperarClientesNuevos.Abort()
            End If

        End If

        ' The queue is stopped last, once the accept thread can no longer add sockets to it.
        If IsNothing(_ColaSolicitudesConexion) = False Then _ColaSolicitudesConexion.Detener()

    End Sub

    Public Sub SetCertificadoFromHex(ByVal HexCertificado As String) Implements ITransActTCPServer.SetCertificadoFromHex
        ' With TextoPlano the call is silently ignored and no certificate is stored.
        If TipoEncriptacionRequiereCertificado() = True Then _Certificado = CertificadoSSL.FromHex(HexCertificado)
    End Sub

    Public Sub SetCertificadoFromFilePFX(ByVal Path As String) Implements ITransActTCPServer.SetCertificadoFromFilePFX
        If TipoEncriptacionRequiereCertificado() = True Then _Certificado = CertificadoSSL.FromFilePFX(Path)
    End Sub

    Public Sub SetMetaDataSeparadorInicioYFin(ByVal SeparadorInicioMensaje As String, ByVal SeparadorFinMensaje As String) Implements ITransActTCPServer.SetMetaDataSeparadorInicioYFin
        ' The type check means _FormateadorMsgSeteado only becomes True together with values that
        ' match the chosen framing type.
        If _TipoMetaDataMensaje <> ITransActTCPServer.TipoMetaDataMensajes.SeparadorInicio_SeparadorFin Then Throw New Exception("SEPARADOR DE INICIO Y FIN SOLO DEBEN SETEARSE SI EL TIPO DE METADATA DE MENSAJE ES: " & ITransActTCPServer.TipoMetaDataMensajes.SeparadorInicio_SeparadorFin.ToString)
        _SeparadorInicioMensaje = SeparadorInicioMensaje
        _SeparadorFinMensaje = SeparadorFinMensaje
        _FormateadorMsgSeteado = True
    End Sub

    Public Sub SetMetaDataSeparadorInicioYLargo(ByVal SeparadorInicioMensaje As String, ByVal CantCaracteresLargo As Integer) Implements ITransActTCPServer.SetMetaDataSeparadorInicioYLargo
        If _TipoMetaDataMensaje <> ITransActTCPServer.TipoMetaDataMensajes.SeparadorInicio_Largo Then Throw New Exception("SEPARADOR DE INICIO Y LARGO SOLO DEBEN SETEARSE SI EL TIPO DE METADATA DE MENSAJE ES: " & ITransActTCPServer.TipoMetaDataMensajes.SeparadorInicio_Largo.ToString)
        _SeparadorInicioMensaje = SeparadorInicioMensaje
        _CantCaracteresLargo = CantCaracteresLargo
        _FormateadorMsgSeteado = True
    End Sub

#End Region

#Region "GETTERS"

    Public Function EstaConectadoCliente(ByVal IdConexion As Integer) As Boolean Implements ITransActTCPServer.EstaConectadoCliente
        Return _PoolClientes.EstaConectadoCliente(IdConexion)
    End Function

#End Region

#Region "LISTENERS"

    ''' <summary>
    ''' Forwarded even while stopped, unlike the two handlers below, so disconnections caused by
    ''' DetenerServidor still reach callers.
    ''' </summary>
    Private Sub ClienteConectadoCambioEstadoConexion(ByVal IdConexion As Integer, ByVal DireccionIp As String, ByVal Estado As ITransActTCPServer.EstadoClienteConectado) Handles _PoolClientes.evtClienteConectado_CambioEstado
        RaiseEvent evtClienteConectado_CambioEstado(IdConexion, DireccionIp, Estado)
    End Sub

    Private Sub RecibirMensaje(ByVal IdConexion As Integer, ByVal DireccionIp As String, ByVal Mensaje As String, ByVal Cantidad As Integer) Handles _PoolClientes.evtLlegoMensajeDeCliente
        ' Messages that arrive after a stop are discarded.
        If _Detenido = True Then Exit Sub
        RaiseEvent evtLlegoMensajeDeCliente(IdConexion, DireccionIp, Mensaje, Cantidad)
    End Sub

    Private Sub OcurrioError(ByVal IdConexion As Integer, ByVal DireccionIP As String, ByVal MensajeDeError As String) Handles _PoolClientes.evtOcurrioError
        ' This check also silences LoguearErrorDeServidor, because that method routes through this
        ' handler.
        If _Detenido = True Then Exit Sub
        RaiseEvent evtOcurrioError(IdConexion, DireccionIP, MensajeDeError)
    End Sub

#End Region

#Region "PUBLICOS"

    Public Sub IniciarServidor() Implements ITransActTCPServer.IniciarServidor

        ' Failures are logged, not thrown, so callers learn of them only through evtOcurrioError.
        Try

            SyncLock _LockDetener

                If _Detenido = True Then

                    ' Set before starting so early events are not discarded. If
                    ' ConstruirThreadEsperaCliente fails, it calls DetenerServidor from inside
                    ' this lock, which works because SyncLock is reentrant on the same thread.
                    _Detenido = False

                    _PoolClientes.IniciarPool()
                    ConstruirThreadEsperaCliente()

                End If

            End SyncLock

        Catch ex As Exception
            LoguearErrorDeServidor("ERROR AL INICIAR SERVIDOR | ERROR=" & ex.Message)
        End Try

    End Sub

    Public Sub DetenerServidor() Implements ITransActTCPServer.DetenerServidor

        Try

            SyncLock _LockDetener

                ' A repeated stop is a no-op.
                If _Detenido = False Then

                    ' Once this is True, a later failure in this block is swallowed, because the
                    ' logger's event is suppressed while stopped.
                    _Detenido = True

                    ' The pool stops first, then the listener and the queue.
                    _PoolClientes.DetenerPool()
                    DestruirThreadEsperaCliente()

                End If

            End SyncLock

        Catch ex As Exception
            LoguearErrorDeServidor("ERROR AL DETENER SERVIDOR | ERROR=" & ex.Message)
        End Try

    End Sub

    Public Function EnviarMensajeACliente(ByVal IdConexion As Integer, ByVal Mensaje As String) As Boolean Implements ITransActTCPServer.EnviarMensajeACliente

        ' Holding the lock means a stop waits for an in-flight send, and no send can begin during
        ' a stop.
        SyncLock _LockDetener
            If _Detenido = True Then Throw New Exception("NO SE PUEDE ENVIAR MENSAJE EN SERVER DETENIDO")
            Return _PoolClientes.EnviarMensajeACliente(IdConexion, Mensaje)
        End SyncLock

    End Function

    Public Sub CerrarleConexionACliente(ByVal IdConexion As Integer) Implements ITransActTCPServer.CerrarleConexionACliente
        ' No lock and no stopped check: the request is passed to the pool even while the server is
        ' stopped.
        If IsNothing(_PoolClientes) = False Then _PoolClientes.CerrarleConexionACliente(IdConexion)
    End Sub

    Public Function CantPendiente() As Integer Implements ITransActTCPServer.CantPendiente

        Dim CantTotalPendiente As Integer = 0

        ' Example: 3 requests waiting in the queue and 7 pending in the pool give 10.
        If _ColaSolicitudesConexion Is Nothing = False Then CantTotalPendiente = _ColaSolicitudesConexion.CantidadPendienteEnCola

        If _PoolClientes Is Nothing = False Then CantTotalPendiente += _PoolClientes.CantPendiente

        Return CantTotalPendiente

    End Function

    Public Function ListaClientesConectados() As List(Of ITransActTCPServer.DTOTCPServerClienteConectado) Implements ITransActTCPServer.ListaClientesConectados
        Return _PoolClientes.ListaClientesConectados()
    End Function

#End Region

#Region "PRIVADOS"

    ''' <summary>
    ''' Runs on the dedicated listener thread. It ends either right after an accept that finds the
    ''' server stopped, or after a failed accept once _Detenido is True.
    ''' </summary>
    Private Sub EsperarClientesNuevos()

        While (True)

            Dim ClienteTCP As TcpClient

            Try

                ClienteTCP = _ServidorTCP.AcceptTcpClient

                ' A socket accepted in a race with a stop is closed instead of queued.
                If _Detenido = True Then
                    ClienteTCP.Close()
                    Exit Sub
                End If

                AgregarSolicitudAColaSolicitudesConexion(ClienteTCP)

            Catch ex As Exception
                'Ignorar: se genero error cuando se llamo a "_ServidorTCP.AcceptTcpClient"
                'porque se llamo a "_ServidorTCP.Stop()" en otro thread
                'lo cual implica que la instancia del servidor fue destruida
                'y no hay nuevas solicitudes de conexion que aceptar.
            End Try

            ' If an exception occurs while the server is running, the loop simply keeps accepting.
            If _Detenido = True Then Exit While

        End While

    End Sub

    ''' <summary>
    ''' The accept thread only enqueues, so per-connection setup runs on the queue's consumer
    ''' instead of delaying the next accept.
    ''' </summary>
    Private Sub AgregarSolicitudAColaSolicitudesConexion(ByVal objCli As TcpClient)

        'Se encola la solicitud de conexion y se sigue captando nuevas solicitudes.
        _ColaSolicitudesConexion.AgregarElementoACola(objCli)

    End Sub

    ''' <summary>
    ''' Runs on the request queue's consumer. The configuration is validated per connection, so
    ''' a missing formatter or certificate closes every incoming connection and logs an error
    ''' for each.
    ''' </summary>
    Private Sub ProcesarSolicitudDeConexion(ByVal ClienteTCP As TcpClient) Handles _ColaSolicitudesConexion.evtElementoConsumidoDeCola

        Try

            VerificarFormateadorMensajes()
            VerificarCertificadoPresente()

            ' Stays Nothing for SinMetaData, and Nothing is passed as is to the factory.
            Dim FormateadorMsg As absFormateadorMensajes = Nothing

            If _FormateadorMsgSeteado = True Then FormateadorMsg = ConstruirFormateador()

            Dim ClienteConectado As absConexion = New Factory().ConstruirConexion(ClienteTCP, FormateadorMsg, _TipoEncriptacion, _Certificado, True)
            ' The connection gets the same threading and queue settings as the pool before it
            ' joins.
            ClienteConectado.SetearConfiguracion(_DesactivarMultiThreading, _MilisegundosConsumoColas, _CantMaxEnColas)

            _PoolClientes.AgregarClienteConectadoAlPool(ClienteConectado)

        Catch ex As Exception
            LoguearErrorDeServidor("ERROR EN SERVIDOR AL PROCESAR CONEXION ENTRANTE | ERROR=" & ex.Message)
            ' On any failure the raw socket is closed, so no half-built connection stays open.
            ClienteTCP.Close()
        End Try

    End Sub

    ''' <summary>
    ''' The Else branch cannot be reached from ProcesarSolicitudDeConexion, because it calls this
    ''' only when the flag is set, and only a matching setter sets it.
    ''' </summary>
    Private Function ConstruirFormateador() As absFormateadorMensajes

        If _TipoMetaDataMensaje = ITransActTCPServer.TipoMetaDataMensajes.SeparadorInicio_SeparadorFin Then
            Return New FMSeparaInicYSeparaFin(_SeparadorInicioMensaje, _SeparadorFinMensaje)
        ElseIf _TipoMetaDataMensaje = ITransActTCPServer.TipoMetaDataMensajes.SeparadorInicio_Largo Then
            Return New FMSeparaInicYLargo(_SeparadorInicioMensaje, _CantCaracteresLargo)
        Else
            Throw New Exception("SOLO SE DEBE CONSTRUIR FORMATEADOR SI EL TIPO DE METADATA DE MENSAJE ES DISTINTO DE SIN_METADATA")
        End If

    End Function

#Region "VALIDACIONES"

    Private Sub VerificarFormateadorMensajes()
        ' And evaluates both sides. Example: SeparadorInicio_Largo without
        ' SetMetaDataSeparadorInicioYLargo throws, naming the type.
        If TipoMetaDataRequiereFormateadorMensajes() And Not HayFormateadorMensajesSeteado() Then Throw New Exception("DEBE SETEAR LOS VALORES CORRESPONDIENTES AL TIPO DE METADATA: " & _TipoMetaDataMensaje.ToString)
    End Sub

    Private Sub VerificarCertificadoPresente()
        If TipoEncriptacionRequiereCertificado() And Not HayCertificadoSeteado() Then Throw New Exception("DEBE SETEAR UN CERTIFICADO PARA EL TIPO DE ENCRIPTACION: " & _TipoEncriptacion.ToString)
    End Sub

    ''' <summary>
    ''' Every SSL or TLS value counts as requiring a certificate.
    ''' </summary>
    Private Function TipoEncriptacionRequiereCertificado() As Boolean
        Return (_TipoEncriptacion <> ITransActTCPServer.TipoEncriptacion.TextoPlano)
    End Function

    Private Function HayCertificadoSeteado()
        Return IsNothing(_Certificado) = False
    End Function

    Private Function HayFormateadorMensajesSeteado()
        Return _FormateadorMsgSeteado
    End Function

    Private Function TipoMetaDataRequiereFormateadorMensajes() As Boolean
        Return (_TipoMetaDataMensaje <> ITransActTCPServer.TipoMetaDataMensajes.SinMetaData)
    End Function

#End Region

#Region "LOGGER"

    ''' <summary>
    ''' Id -1 marks a server-level error, and the IP slot carries the server name. Because it goes
    ''' through OcurrioError, nothing is raised while the server is stopped.
    ''' </summary>
    Private Sub LoguearErrorDeServidor(ByVal Mensaje As String)
        OcurrioError(-1, NOMBRE_SERVIDOR_PARA_LOGS, Mensaje)
    End Sub

#End Region

#End Region

End Class
