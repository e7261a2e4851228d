Imports System.Net
Imports System.Net.Sockets
Imports WelmeVo.Common.TCP.Conexion
Imports System.Text
Imports System.Threading
Imports System.Timers

'''<summary>
'''VERSION 3: CLiente que conforma los datos necesarios para formar una conexión a un servidor y delega un objeto <see cref="absConexion"/> para administrar 
'''la conexión con un servidor TCP.
'''</summary>
'''<remarks>
'''<list type="bullet">
''' <listheader>
'''     <term>REMARKS:</term>>
''' </listheader>
''' <item>
'''     <term>CLIENTES_TCP_V2:</term>
'''     <description>
'''     El objetivo fundamental de dicha versión surgio de una necesidad de permitir un uso más parametrizado de los diferentes tipos de protocolos
'''     basados en TCP. Una simple instanciación parametrizada de la clase Cliente da como resultado la posibilidad de conformar un cliente TCP
'''     adecuado a una necesidad específica, permitiendo diferentes tipos de encriptación, y formateos de mensajeería a su antójo: SEPARADOR + FIN o
'''     SEPARADOR + LARGO DE CARACTERES    
'''     </description>
''' </item>
''' <item>
'''     <term>-REFACTOR + AGREGACION DE CONEXIONES:</term>
'''     <description>
'''     Esta última actualización incluía un refactor completo de la solución, basandose la estructura en las mejoras surgidas con la previa versión.
'''     Además continuan la tendencia antes planteada de separación en capas de responsabilidad. A su vez se desacoplo un objeto <see cref="absConexion"/> encargado de 
'''     las diferentes responsabilidades que se suponian asumir antes del cliente de forma directa. La conexión es ahora la que se encarga de formatear los 
'''     mensajes, encriptar, desencriptar, y demás interacciones con los protocolos TCP. La conexión es ahora un elemento similar a todos los protocolos 
'''     establecidos, y permite generar funcionamientos <b> THREAD SAFE </b> sobre conexiones de clientes individuales. La nueva estructura soporta flujos 
'''     con mulitples conexiones, ya que plantean sobre el cliente esta tendencia construyendo un contenedor para dichas conexiones, manteniendo el cliente 
'''     por detrás una sola conexión general hacia una IP preestablecida.
'''     </description>
''' </item>
''' <item>
'''     <term> -MEJORAS:</term>
'''     <description>
'''     Se incluyeron realmente muchas nuevas opciones como instanciación del cliente sin verificar previa conexión (principios de solución asicronica) 
'''     gestión de información para general contingencia con la posibilidad de un host primario y secundario. Este último se levanto como secundario 
'''     si no se podía levantar el primario, resignando si el sistema ya tenia levantada una primaria (se cae y se vuelve a levantar la primaria)
'''     </description>
''' </item>
''' <item>
'''     <term> -CLIENTE TCP METODOLOGIA:</term>
'''     <description>
'''     Se planteo una nueva metodología para cambiar el tipo de interacción necesaria para levantar un cliente. Para ello se definio una separación
'''     de conceptos previos a la cprresponsabilidad del cliente. La conformación del cliente ahora queda dividida en los siguientes grupos. 
'''     <list type="bullet">
'''     <item> Definición de tipo de encriptación y certificados requeridos. </item>
'''     <item> Definiciín del tipo y formateo de mensajería. </item>
'''     <item> Definición de direcciones ips y puerto destinos, como también direcciones y puertos de contingencia. </item>
'''     <item> Configuraciones propias para generar la conectividad. </item>
'''     <item> Flujo de mensajes de inicio y fin de la conexión </item>
'''     <item> Intentos de reconexión </item>
'''     </list>
'''     Toda la utilización del nuevo cliente TCP se delimito en la definición de un enumerado en el cliente que contabilizaba la serie de pasos necesarios
'''     para levantar un cliente correctamente. A su vez se indico que todo flujo que inicie el cliente debía comenzar por una método de Conectar (Public Sub)
'''     y finalizar en un Desconectar (Public Sub), previniendo asi la realización de flujos circulares. Los mismos eran causados por el hecho de que el 
'''     cliente es un asociación strong-reference de una conexión, la cual a su vez ejecuta mensajes sobre su protocolo TCP. Al cortarse una conexión
'''     auntomaticamente este proceso era ejecutado por la conexión para el cliente. Generando asi un posible flujo circular. La solución a ello permitiendo
'''     partir de desconexiones por parte del usuario del cliente (controlando automáticamente), y de la conexión (manda un mensaje de desconexión automático).
'''     </description>
''' </item>
''' </list>
''' </remarks>
Public Class TCPClient
    Implements ITransActTCPClient

    Private Const INTERVALO_SEGUNDOS_RECONEXION_AUTOMATICA As Integer = 3
    Private Const DEFAULT_INTERVALO_MILISEGUNDOS_CONSUMO_COLAS As Integer = 5
    Private Const DEFAULT_CANTIDAD_TOPE_COLAS As Integer = 5000

    Private _MilisegundosConsumoColas As Integer = DEFAULT_INTERVALO_MILISEGUNDOS_CONSUMO_COLAS
    Private _CantMaxEnColas As Integer = DEFAULT_CANTIDAD_TOPE_COLAS
    Private _DesactivarMultiThreading As Boolean
    Private _FormateadorMsgSeteado As Boolean = False
    Private _SeparadorInicioMensaje As String
    Private _SeparadorFinMensaje As String
    Private _CantCaracteresLargo As Integer
    Private _TipoEncriptacion As ITransActTCPClient.TipoEncriptacion
    Private _TipoMetaDataMensaje As ITransActTCPClient.TipoMetaDataMensajes
    Private _Certificado As CertificadoSSL
    Private _ClienteTCP As Sockets.TcpClient
    Private _CnxDireccionIP As String
    Private _CnxPuerto As Integer
    Private _DireccionIP As String
    Private _DireccionIP2 As String
    Private _Puerto As Integer
    Private _Puerto2 As Integer
    Private _IntentoConexion As Integer
    Private _MsgInicio As String

    Private _TimerReConexionAutomatica As System.Timers.Timer
    Private _DetenidoPorElUsuario As Boolean = True
    Private _Reconectando As Boolean = False
    '##################################################
    '###### PROPIEDAD DE CONEXION
    '##################################################
    Private WithEvents _ConexionServidor As absConexion

    '##################################################
    '###### EVENTOS DEL CLIENTE
    '##################################################
    Public Event evtCambioEstadoConexion_v001(ByVal DireccionIP As String, ByVal Puerto As String, ByVal Estado As ITransActTCPClient.EstadoClienteConectado, ByVal Descripcion As String) Implements ITransActTCPClient.evtCambioEstadoConexion_v001
    Public Event evtCambioEstadoConexion(ByVal Estado As ITransActTCPClient.EstadoClienteConectado) Implements ITransActTCPClient.evtCambioEstadoConexion
    Public Event evtLlegoMensajeDeServidor(ByVal Mensaje As String) Implements ITransActTCPClient.evtLlegoMensajeDeServidor
    Public Event evtOcurrioError(ByVal MensajeDeError As String) Implements ITransActTCPClient.evtOcurrioError

    Private _ThConectar As Thread
    Private _LockTmrReconexion As New Object
    Private _LockDetener As New Object

    Public Sub New(ByVal TipoEncriptacion As ITransActTCPClient.TipoEncriptacion, _
                   ByVal TipoMetaDataMensajes As ITransActTCPClient.TipoMetaDataMensajes)

        ' A new client starts as stopped, so no events are raised and no sends are accepted
        ' until Conectar.
        _DetenidoPorElUsuario = True
        _TipoEncriptacion = TipoEncriptacion
        _TipoMetaDataMensaje = TipoMetaDataMensajes
        _IntentoConexion = 1
    End Sub

    Public Sub SetearConfiguracion(DesactivarMultiThreading As Boolean, MilisegundosConsumoColas As Integer, CantMaxEnColas As Integer)
        _MilisegundosConsumoColas = MilisegundosConsumoColas
        _CantMaxEnColas = CantMaxEnColas
        _DesactivarMultiThreading = DesactivarMultiThreading
        ' This applies immediately if a connection exists. Otherwise the values are kept and
        ' applied once a connection is built.
        CargarConfiguracion()
    End Sub

    Private Sub CargarConfiguracion()
        If _ConexionServidor Is Nothing Then Return
        _ConexionServidor.SetearConfiguracion(_DesactivarMultiThreading, _MilisegundosConsumoColas, _CantMaxEnColas)
    End Sub

    Public Sub SetCertificadoFromHex(HexCertificado As String) Implements ITransActTCPClient.SetCertificadoFromHex
        ' When the encryption type is TextoPlano, the certificate is silently ignored.
        If Not TipoEncriptacionRequiereCertificado() Then Return

        _Certificado = CertificadoSSL.FromHex(HexCertificado)
    End Sub

    Public Sub SetCertificadoFromFilePFX(Path As String) Implements ITransActTCPClient.SetCertificadoFromFilePFX
        If Not TipoEncriptacionRequiereCertificado() Then Return
        _Certificado = CertificadoSSL.FromFilePFX(Path)
    End Sub

    Public Sub SetMetaDataSeparadorInicioYFin(SeparadorInicioMensaje As String, SeparadorFinMensaje As String) Implements ITransActTCPClient.SetMetaDataSeparadorInicioYFin

        ' The setter must match the metadata type given to the constructor. It is the only
        ' place that marks a formatter as set, so ConstruirFormateador is reached only for a
        ' matching type.
        If Not _TipoMetaDataMensaje = ITransActTCPClient.TipoMetaDataMensajes.SeparadorInicio_SeparadorFin Then Throw New Exception("SEPARADOR DE INICIO Y FIN SOLO DEBEN SETEARSE SI EL TIPO DE METADATA DE MENSAJE ES: " & ITransActTCPClient.TipoMetaDataMensajes.SeparadorInicio_SeparadorFin.ToString)
        _SeparadorInicioMensaje = SeparadorInicioMensaje
        _SeparadorFinMensaje = SeparadorFinMensaje
        _FormateadorMsgSeteado = True
    End Sub

    Public Sub SetMetaDataSeparadorInicioYLargo(SeparadorInicioMensaje As String, CantCaracteresLargo As Integer) Implements ITransActTCPClient.SetMetaDataSeparadorInicioYLargo
        If Not _TipoMetaDataMensaje = ITransActTCPClient.TipoMetaDataMensajes.SeparadorInicio_Largo Then Throw New Exception("SEPARADOR DE INICIO Y LARGO SOLO DEBEN SETEARSE SI EL TIPO DE METADATA DE MENSAJE ES: " & ITransActTCPClient.TipoMetaDataMensajes.SeparadorInicio_Largo.ToString)
        _SeparadorInicioMensaje = SeparadorInicioMensaje
        _CantCaracteresLargo = CantCaracteresLargo
        _FormateadorMsgSeteado = True
    End Sub

    Public Sub SetMsgInicio(ByVal MsgInicio As String) Implements ITransActTCPClient.SetMsgInicio
        _MsgInicio = MsgInicio
    End Sub

    Public WriteOnly Property DireccionIP() As String Implements WelmeVo.Common.TCP.Client.ITransActTCPClient.DireccionIP
        Set(ByVal Value As String)
            _DireccionIP = FormatearIP(Value)
        End Set
    End Property

    Public WriteOnly Property DireccionIP2() As String Implements WelmeVo.Common.TCP.Client.ITransActTCPClient.DireccionIP2
        Set(ByVal Value As String)
            _DireccionIP2 = FormatearIP(Value)
        End Set
    End Property

    Public ReadOnly Property ConexionDireccionIP() As String Implements WelmeVo.Common.TCP.Client.ITransActTCPClient.ConexionDireccionIP
        Get
            Return _CnxDireccionIP
        End Get
    End Property

    Public WriteOnly Property Puerto() As Integer Implements WelmeVo.Common.TCP.Client.ITransActTCPClient.Puerto
        Set(ByVal Value As Integer)
            _Puerto = Value
        End Set
    End Property

    Public WriteOnly Property Puerto2() As Integer Implements WelmeVo.Common.TCP.Client.ITransActTCPClient.Puerto2
        Set(ByVal Value As Integer)
            _Puerto2 = Value
        End Set
    End Property

    Public ReadOnly Property ConexionPuerto() As Integer Implements WelmeVo.Common.TCP.Client.ITransActTCPClient.ConexionPuerto
        Get
            Return _CnxPuerto
        End Get
    End Property

    Public ReadOnly Property EstadoConexion() As ITransActTCPClient.EstadoClienteConectado Implements WelmeVo.Common.TCP.Client.ITransActTCPClient.EstadoConexion
        Get
            ' This reflects only the current connection object. It is closed before the first
            ' connect and after a failed one.
            If Not IsNothing(_ConexionServidor) AndAlso _ConexionServidor.EstaConectado Then
                Return ITransActTCPClient.EstadoClienteConectado.ConexionEstablecida
            Else : Return ITransActTCPClient.EstadoClienteConectado.ConexionCerrada
            End If
        End Get
    End Property

    Private Sub CambioEstadoConexion(IdConexion As Integer, DireccionIp As String, Estado As absConexion.EstadoClienteConectado) Handles _ConexionServidor.evtCambioEstadoConexion
        NotificarEstadoConexion(ObtenerEstadoByEstadoConexion(Estado))
    End Sub

    Private Sub RecibirMensaje(IdConexion As Integer, DireccionIp As String, Datos As String, Cantidad As Integer) Handles _ConexionServidor.evtLlegoMensaje
        ' Messages and errors from the connection are dropped after Desconectar, including
        ' those raised while it closes.
        If _DetenidoPorElUsuario Then Return
        RaiseEvent evtLlegoMensajeDeServidor(Datos)
    End Sub

    Private Sub OcurrioError(IdConexion As Integer, DireccionIp As String, MensajeDeError As String) Handles _ConexionServidor.evtOcurrioError
        If _DetenidoPorElUsuario Then Return
        RaiseEvent evtOcurrioError(MensajeDeError)
    End Sub

    Public Sub Conectar() Implements WelmeVo.Common.TCP.Client.ITransActTCPClient.Conectar
        ' Holding _LockDetener keeps a concurrent Desconectar or send from seeing the flag
        ' cleared before the connect thread and the timer are started.
        SyncLock _LockDetener
            _DetenidoPorElUsuario = False
            ConectarCliente()
            ' The timer runs for as long as the client is not stopped, so every drop is
            ' retried every INTERVALO_SEGUNDOS_RECONEXION_AUTOMATICA seconds without further
            ' calls.
            IniciarReConexionAutomatica()
        End SyncLock
    End Sub

    Public Sub Desconectar() Implements WelmeVo.Common.TCP.Client.ITransActTCPClient.Desconectar
        SyncLock _LockDetener
            _DetenidoPorElUsuario = True
            DetenerReConexionAutomatica()
            ' The flag is set before closing, so the close notification maps to
            ' ConexionDetenidaPorUsuario and later events are ignored.
            If Not IsNothing(_ConexionServidor) Then _ConexionServidor.CerrarConexion()
        End SyncLock
    End Sub

    Private Sub IniciarReConexionAutomatica()

        If IsNothing(_TimerReConexionAutomatica) Then
            _TimerReConexionAutomatica = New System.Timers.Timer
            AddHandler _TimerReConexionAutomatica.Elapsed, AddressOf TimerReConexionAutomatica_Tick
            _TimerReConexionAutomatica.Enabled = False
            ' 3 seconds gives 3000 ms. System.Timers.Timer raises Elapsed on pool threads,
            ' which is why the tick locks.
            _TimerReConexionAutomatica.Interval = INTERVALO_SEGUNDOS_RECONEXION_AUTOMATICA * 1000
        End If

        _TimerReConexionAutomatica.Start()

    End Sub

    Private Sub TimerReConexionAutomatica_Tick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' These flags are checked once without the lock and again inside it. A tick that fires
        ' while a connect is running returns at once instead of queuing behind the lock, and a
        ' stop or connect that happened while waiting is still honoured.
        If _DetenidoPorElUsuario Then Return
        If _Reconectando Then Return

        SyncLock _LockTmrReconexion
            If _DetenidoPorElUsuario Then Return
            If _Reconectando Then Return
            If IsNothing(_ConexionServidor) OrElse Not _ConexionServidor.EstaConectado Then
                ConectarSocket()
            End If
        End SyncLock

    End Sub

    Private Sub DetenerReConexionAutomatica()
        If Not IsNothing(_TimerReConexionAutomatica) Then
            _TimerReConexionAutomatica.Stop()
            RemoveHandler _TimerReConexionAutomatica.Elapsed, AddressOf TimerReConexionAutomatica_Tick
        End If

        ' The timer is discarded rather than kept. The next Conectar builds a fresh one and
        ' attaches exactly one Elapsed handler.
        _TimerReConexionAutomatica = Nothing
    End Sub

    Private Sub ConectarCliente()
        If IsNothing(_ClienteTCP) OrElse IsNothing(_ClienteTCP.Client) OrElse (Not _ClienteTCP.Connected) Then
            ' A connect thread still running goes on with the connect; only a new one is started.
            If IsNothing(_ThConectar) OrElse _ThConectar.ThreadState <> ThreadState.Running Then
                _ThConectar = New Thread(AddressOf ConectarSocket)
                _ThConectar.Start()
            End If
        End If
    End Sub

    Private Sub ConectarSocket()
        Try
            ' This is the same lock the timer tick holds when it calls ConectarSocket.
            ' SyncLock is re-entrant on the same thread, so that nested call does not block,
            ' while a connect started by Conectar and a tick cannot overlap.
            SyncLock _LockTmrReconexion
                Dim Conectado As Boolean = False
                _Reconectando = True

                Try

                    ' Primary address and port are required even when only the fallback is
                    ' reachable.
                    If Trim(_DireccionIP) = "" Or _Puerto < 1 Then Throw New Exception("Direccion y Puerto son obligatorios")
                    _CnxDireccionIP = _DireccionIP
                    _CnxPuerto = _Puerto

                    If Trim(_DireccionIP2) <> "" Then
                        ' _IntentoConexion cycles 1, 2, 3 and back to 1, so two attempts go to
                        ' the primary and every third goes to the fallback. This only happens
                        ' when DireccionIP2 is not blank, and the fallback always pairs
                        ' DireccionIP2 with Puerto2.
                        If _IntentoConexion > 2 Then
                            _CnxDireccionIP = _DireccionIP2
                            _CnxPuerto = _Puerto2
                        End If
                    End If

                    NotificarEstadoConexion(ITransActTCPClient.EstadoClienteConectado.IniciandoConexion)

                    Dim IPAddress As System.Net.IPAddress() = ResolverIPHost(Trim(_CnxDireccionIP))

                    If Not IsNothing(IPAddress) Then
                        For Each Ip In IPAddress
                            If Not IsNothing(Ip) Then
                                If ConectarIPAddress(Ip, _CnxPuerto) Then
                                    'ClienteTCP conectado!
                                    VerificarFormateadorMensajes()
                                    VerificarCertificadoPresente()
                                    Dim formateador As FormateadorMensajes.absFormateadorMensajes = Nothing
                                    If _FormateadorMsgSeteado Then
                                        formateador = ConstruirFormateador()
                                    End If

                                    ' Each successful connect replaces the connection object,
                                    ' and WithEvents moves the handlers onto the new one.
                                    _ConexionServidor = New Conexion.Factory().ConstruirConexion(_ClienteTCP, formateador, _TipoEncriptacion, _Certificado, False)
                                    ' After a Desconectar made during the connect the connection is
                                    ' not started, and its socket is closed below.
                                    SyncLock _LockDetener
                                        If _DetenidoPorElUsuario Then Exit For
                                        _ConexionServidor.IniciarConexion(0)
                                    End SyncLock
                                    ' This is called again after the connection object is
                                    ' built, so queue settings passed earlier through
                                    ' SetearConfiguracion are applied to each new connection.
                                    CargarConfiguracion()
                                    Conectado = True
                                    Exit For
                                Else
                                    Thread.Sleep(5)
                                End If
                            End If
                            ' Desconectar can stop the loop between addresses, so the
                            ' remaining resolved addresses are not tried after a user stop.
                            If _DetenidoPorElUsuario Then Exit For
                        Next
                    End If

                Catch ex As Exception
                    RaiseEvent evtOcurrioError("ERROR AL CONECTAR SOCKET | ERROR=" + ex.Message + " | " + ex.GetBaseException.Message)

                Finally
                    'Si no se creó una conexion, se cerró la misma o hubo algún error. Dejo el proceso de reconexión automática abierto; el socket que no llegó a ser conexión se cierra.
                    Try
                        ' Any exception from the start message or from event handlers is
                        ' swallowed here, so the connection stays up even if the start message
                        ' could not be sent.
                        If Conectado Then
                            _IntentoConexion = 1
                            ' This runs while _LockTmrReconexion is held, and
                            ' EnviarMensajeAlServidor then takes _LockDetener. Code that holds
                            ' _LockDetener must therefore never wait for _LockTmrReconexion on
                            ' the same thread. Conectar only starts a thread, so it never
                            ' waits.
                            EnviarMsgInicio()
                            NotificarEstadoConexion(ITransActTCPClient.EstadoClienteConectado.ConexionEstablecida)

                        Else
                            ' A failure moves to the next slot of the 1-2-3 cycle and wraps
                            ' past 3. A success resets it to 1, so a later drop starts again
                            ' on the primary.
                            _IntentoConexion += 1
                            If _IntentoConexion > 3 Then _IntentoConexion = 1
                            If Not IsNothing(_ClienteTCP) AndAlso EstadoConexion = ITransActTCPClient.EstadoClienteConectado.ConexionCerrada Then _ClienteTCP.Close()
                            NotificarEstadoConexion(ITransActTCPClient.EstadoClienteConectado.ConexionCerrada)
                        End If
                    Catch ex As Exception
                    End Try
                End Try
            End SyncLock

        Catch ex As Exception
            Throw ex
        Finally
            ' This is cleared outside the lock and in a Finally, so any exit, thrown or not,
            ' lets later timer ticks try again.
            _Reconectando = False
        End Try
    End Sub

    Private Sub NotificarEstadoConexion(Estado As ITransActTCPClient.EstadoClienteConectado)
        Try
            Dim Descripcion As String = ""
            If Estado = ITransActTCPClient.EstadoClienteConectado.ConexionEstablecida Then
                ' "CONTINGENCIA" is reported only when the fallback endpoint differs from the
                ' primary and the current address is the fallback address.
                If (_DireccionIP <> _DireccionIP2 OrElse _Puerto <> _Puerto2) AndAlso _CnxDireccionIP = _DireccionIP2 Then
                    Descripcion = "CONTINGENCIA"
                End If
            End If

            RaiseEvent evtCambioEstadoConexion(Estado)
            ' Puerto is declared as String on this event, so the Integer port is converted
            ' implicitly.
            RaiseEvent evtCambioEstadoConexion_v001(_CnxDireccionIP, _CnxPuerto, Estado, Descripcion)

        Catch ex As Exception
            'No produce error. Evita interrumpir el flujo.
        End Try
    End Sub

    Private Function ConstruirFormateador() As FormateadorMensajes.absFormateadorMensajes
        If _TipoMetaDataMensaje = ITransActTCPClient.TipoMetaDataMensajes.SeparadorInicio_SeparadorFin Then
            Return New FormateadorMensajes.FMSeparaInicYSeparaFin(_SeparadorInicioMensaje, _SeparadorFinMensaje)
        ElseIf _TipoMetaDataMensaje = ITransActTCPClient.TipoMetaDataMensajes.SeparadorInicio_Largo Then
            Return New FormateadorMensajes.FMSeparaInicYLargo(_SeparadorInicioMensaje, _CantCaracteresLargo)
        Else : Throw New Exception("SOLO SE DEBE CONSTRUIR FORMATEADOR SI EL TIPO DE METADATA DE MENSAJE ES DISTINTO DE SIN_METADATA")
        End If
    End Function

    Private Sub EnviarMsgInicio()
        If Trim(_MsgInicio) <> "" Then
            Dim MsgFormateado As String = ObtenerMsgInicioFormateado(_MsgInicio)
            EnviarMensajeAlServidor(MsgFormateado)
        End If
    End Sub

    Private Function ObtenerMsgInicioFormateado(ByVal Msg As String) As String

        Dim Ini1 As Integer = Msg.IndexOf("<BCD2>")
        Dim Fin1 As Integer = Msg.IndexOf("</BCD2>")

        If Ini1 >= 0 Then
            ' 6 and 7 are the lengths of "<BCD2>" and "</BCD2>". A closing tag must follow the
            ' opening tag, or the negative length makes Substring throw.
            Dim Stamp As String = Msg.Substring(Ini1 + 6, Fin1 - (Ini1 + 6))
            ' The packed bytes go to the very front, followed by the text before the tag and
            ' then the text after the closing tag. For example, "ABC<BCD2>1234</BCD2>XYZ"
            ' becomes Chr(&H12) & Chr(&H34) & "ABC" & "XYZ".
            Msg = ASCIItoBCD(Stamp, 2, False) + Left(Msg, Ini1) + Msg.Substring(Fin1 + 7, Len(Msg) - (Fin1 + 7))
            Msg = ObtenerMsgInicioFormateado(Msg)
        End If

        Return Msg
    End Function


    Private Function ConectarIPAddress(IPDireccion As IPAddress, IPPuerto As Integer) As Boolean
        Dim Conexion As Boolean = False
        Dim TmpClient As New Sockets.TcpClient
        Try
            Dim IpServer As New IPEndPoint(IPDireccion, IPPuerto)
            TmpClient.Connect(IpServer)
            If TmpClient.Connected Then
                _ClienteTCP = TmpClient
                Conexion = True
            End If

        Catch ex As Exception
            TmpClient.Close()
            RaiseEvent evtOcurrioError("ERROR AL CONECTAR A IP DEL SERVIDOR | ERROR=" + ex.Message)
        End Try

        Return Conexion
    End Function

    Public Function EnviarMensajeAlServidor(Mensaje As String) As Boolean Implements ITransActTCPClient.EnviarMensajeAlServidor
        Dim Enviado As Boolean = False

        SyncLock _LockDetener
            ' Sending is refused while stopped. Holding the lock means Desconectar cannot
            ' close the connection halfway through a send.
            If _DetenidoPorElUsuario Then Throw New Exception("NO SE PUEDE ENVIAR MENSAJE EN CLIENTE DETENIDO")
            If Not IsNothing(_ConexionServidor) Then Enviado = _ConexionServidor.EnviarMensaje(Mensaje)
        End SyncLock

        Return Enviado
    End Function

    Private Sub VerificarFormateadorMensajes()
        If TipoMetaDataRequiereFormateadorMensajes() And Not HayFormateadorMensajesSeteado() Then
            Throw New Exception("DEBE SETEAR LOS VALORES CORRESPONDIENTES AL TIPO DE METADATA: " & _TipoMetaDataMensaje.ToString)
        End If
    End Sub

    Private Sub VerificarCertificadoPresente()
        If TipoEncriptacionRequiereCertificado() And Not HayCertificadoSeteado() Then
            Throw New Exception("DEBE SETEAR UN CERTIFICADO PARA EL TIPO DE ENCRIPTACION: " & _TipoEncriptacion.ToString)
        End If
    End Sub

    Private Function TipoEncriptacionRequiereCertificado() As Boolean
        If _TipoEncriptacion <> ITransActTCPClient.TipoEncriptacion.TextoPlano Then
            Return True
        Else : Return False
        End If
    End Function

    Private Function HayCertificadoSeteado()
        Return Not IsNothing(_Certificado)
    End Function

    Private Function HayFormateadorMensajesSeteado()
        Return _FormateadorMsgSeteado
    End Function

    Private Function TipoMetaDataRequiereFormateadorMensajes() As Boolean
        If _TipoMetaDataMensaje <> ITransActTCPClient.TipoMetaDataMensajes.SinMetaData Then
            Return True
        Else : Return False
        End If
    End Function

    Private Function ResolverIPHost(HostIp As String) As Array
        Dim ipEntry As IPHostEntry = Nothing

        Try
            'chek if the server is ipaddress then simply pass it to Socket server
            Dim AddressIP As IPAddress = IPAddress.Parse(HostIp)
            ' The array has two slots, and the second stays Nothing. The caller skips Nothing
            ' entries, so only the parsed address is tried.
            Dim AddresList(1) As IPAddress
            AddresList(0) = AddressIP
            Return AddresList

        Catch ex As Exception

        End Try

        Try
            'If it is not ipaddress then resolve it by dns
            ipEntry = Dns.GetHostEntry(Trim(HostIp))

        Catch ex As Exception

        End Try

        ' DNS is tried first with the trimmed name and then as given. Only this second failure
        ' ends up in the single exception thrown to the caller.
        If IsNothing(ipEntry) Then
            'if again fails then it is not right hostname so throw exception
            Try
                ipEntry = Dns.GetHostEntry(HostIp)

            Catch ex As Exception
                Throw New Exception("NO SE PUDO RESOLVER DIRECCION IP O NOMBRE DEL HOST")
            End Try
        End If

        If Not IsNothing(ipEntry) Then Return ipEntry.AddressList

    End Function

    Private Function ObtenerEstadoByEstadoConexion(ByVal Estado As absConexion.EstadoClienteConectado) As ITransActTCPClient.EstadoClienteConectado
        Select Case Estado
            Case absConexion.EstadoClienteConectado.ConexionEstablecida
                Return ITransActTCPClient.EstadoClienteConectado.ConexionEstablecida
            Case absConexion.EstadoClienteConectado.ConexionCerrada
                ' A close that follows Desconectar is reported as ConexionDetenidaPorUsuario
                ' rather than as a plain close.
                If _DetenidoPorElUsuario Then Return ITransActTCPClient.EstadoClienteConectado.ConexionDetenidaPorUsuario
                Return ITransActTCPClient.EstadoClienteConectado.ConexionCerrada
            Case Else
                Return ITransActTCPClient.EstadoClienteConectado.ConexionCerrada
        End Select
    End Function

    Private Function FormatearIP(HostIp As String) As String
        Try
            Dim IP As String = ""
            Dim Partes() As String = HostIp.Split(".")

            For Each Item In Partes
                If IsNumeric(Item) Then
                    If Trim(IP) <> "" Then IP &= "."
                    IP &= Val(Item)
                Else
                    Return HostIp
                End If
            Next

            Return IP

        Catch ex As Exception
            ' A Nothing input also ends here and comes back as Nothing.
            Return HostIp
        End Try
    End Function

    Private Function ASCIItoBCD(ByVal sString As String, Optional ByVal nBytes As Integer = 0, _
                       Optional ByVal bDerecha As Boolean = False) As String
        Dim lLen As Long, j As Long

        Dim sBCD As String, sBin As String, c As String
        'pasar de un string ascii a cadena binaria como si fuese BCD

        sString = Replace(sString, "=", "D")  'Cambio por las dudas

        sBin = ""
        lLen = Len(sString)

        ' An odd digit count is padded with one "0" nibble, on the left by default or on the
        ' right when bDerecha is set. For example, "123" becomes "0123", which yields the
        ' bytes Chr(&H01) and Chr(&H23).
        If lLen / 2 <> lLen \ 2 Then
            If bDerecha Then  'Rellenar con 0 a izquierda o derecha según parámetro
                sString = sString & "0"
            Else
                sString = "0" & sString
            End If
        End If

        lLen = Len(sString)
        For j = 1 To lLen
            c = Mid(sString, j, 1)
            sBin = sBin & PasaHEXToBIN4(c) 'Armo string binario
        Next

        lLen = Len(sBin) \ 8 'Armo cadena de bytes de código ASCII a partir de binario

        sBCD = ""
        For j = 1 To lLen
            sBCD = sBCD & Chr(PasaADecimal(Mid(sBin, (j * 8 - 7), 8)))
        Next
        'en sBCD tengo el string en BCD
        If nBytes > 0 Then
            ' Pads with null chars up to nBytes but never truncates. For example, "12" with
            ' nBytes 2 gives one byte, Chr(&H12), with one vbNullChar added on the left.
            For j = Len(sBCD) To nBytes - 1   'Si me especificaron longitud la completo con ceros
                If bDerecha Then  'Rellenar con 0 a izquierda o derecha según parámetro
                    sBCD = sBCD & vbNullChar
                Else
                    sBCD = vbNullChar & sBCD
                End If
            Next
        End If
        ASCIItoBCD = sBCD
    End Function

    Public Function PasaHEXToBIN4(ByVal CarHex As String) As String
        Select Case Trim(CarHex)
            Case "0" : Return "0000"
            Case "1" : Return "0001"
            Case "2" : Return "0010"
            Case "3" : Return "0011"
            Case "4" : Return "0100"
            Case "5" : Return "0101"
            Case "6" : Return "0110"
            Case "7" : Return "0111"
            Case "8" : Return "1000"
            Case "9" : Return "1001"
            Case "A" : Return "1010"
            Case "B" : Return "1011"
            Case "C" : Return "1100"
            Case "D" : Return "1101"
            Case "E" : Return "1110"
            Case "F" : Return "1111"
        End Select
        ' Any character other than 0-9 or uppercase A-F adds no bits, which shifts every
        ' following nibble.
        PasaHEXToBIN4 = ""
    End Function

    Private Function PasaADecimal(ByVal NroBinario As String) As Long
        Dim salida As Long

        Dim j As Long, k As Long, N As String

        If InStr(1, NroBinario, "1") = 0 Then
            salida = 0
        Else
            salida = 0
            N = Trim(NroBinario)
            k = 0 : j = 0
            Do
                ' The value is the sum of 2^(Len - position) for each "1". For example,
                ' "00100011" gives 32 + 2 + 1 = 35, which is &H23.
                k = InStr(k + 1, N, "1", vbTextCompare)

                If k <> 0 Then
                    j = j + Exponencial(2, Len(N) - (k))
                End If
            Loop Until k = 0

            salida = j
        End If

        PasaADecimal = salida
    End Function

    Private Function Exponencial(ByVal Base As Long, ByVal Exponente As Long) As Long
        Dim Res As Long, i As Long

        If Exponente = 0 Then
            Exponencial = 1
            Exit Function
        End If

        Res = 1
        ' Plain repeated multiplication. An exponent of 0 returns 1.
        For i = 1 To Exponente
            Res = Res * Base
        Next
        Exponencial = Res
    End Function

End Class
