Imports WelmeVo.Common.TCP.Conexion
Imports WelmeVo.Common.TCP.FormateadorMensajes

Friend Class PoolClientesConectados


#Region "Constantes"


    'Cantidad de segundos que saltara el timer en cada tic
    Private Const INTERVALO_SEGUNDOS_VERIFICAR_ESTADO_CONEXIONES As Integer = 10
    '10 minutos es el máximo de tiempo inactivo para ser cerrada una conexion
    Private Const MINUTOS_TIEMPO_MAXIMO_MINUTOS_INACTIVIDAD As Integer = 10
    Private Const NOMBRE_POOL_PARA_LOGS As String = "TCP-SERVER-POOL"

    'VALORES POR DEFAULT DE LOS PARAMETROS  
    Const DEFAULT_INTERVALO_MILISEGUNDOS_CONSUMIR_COLA_SOLICITUD_CONEXION As Integer = 10
    Const DEFAULT_CANTIDAD_MAXIMA_SOLICITUDES_EN_COLA_CONEXION As Integer = 1000
    Const DEFAULT_INTERVALO_MILISEGUNDOS_CONSUMO_COLAS As Integer = 5
    Const DEFAULT_CANTIDAD_TOPE_COLAS As Integer = 1000

#End Region

#Region "Parámetros"

    ''' <summary>
    ''' Truco que fuerza la carga en los GPCs de esta variable
    ''' </summary>
    ''' <remarks></remarks>
    Private _MilisegundosIntervaloConsumoColaConexion As Integer = DEFAULT_INTERVALO_MILISEGUNDOS_CONSUMIR_COLA_SOLICITUD_CONEXION
    ''' <summary>
    ''' Truco que fuerza la carga en los GPCs de esta variable
    ''' </summary>
    Private _CantTopeEnColaConexion As Integer = DEFAULT_CANTIDAD_MAXIMA_SOLICITUDES_EN_COLA_CONEXION

    ''' <summary>
    ''' Truco que fuerza la carga en los GPCs de esta variable
    ''' </summary>
    ''' <remarks></remarks>
    Private _MilisegundosConsumoColas As Integer = DEFAULT_INTERVALO_MILISEGUNDOS_CONSUMO_COLAS             'Configuración que determina el tiempo de consumo de las colas (tx-rx) por los threads de consumo de colas
    ''' <summary>
    ''' Truco que fuerza la carga en los GPCs de esta variable
    ''' </summary>
    Private _CantMaxEnColas As Integer = DEFAULT_CANTIDAD_TOPE_COLAS                   'Configuración que establece la cantidad máxima de mensajes posibles de englolar en las colas de tx-rx. 
    Private _DesactivarMultiThreading As Boolean = False
#End Region

#Region "Variables de Clase"

    Private _LstClientesConectados As New List(Of absConexion)
    Private _tmrVerificarEstadoConexiones As Timers.Timer
    Private _LockLstClientesConectados As New Object
    Private _Detenido As Boolean = True
    Private _LockDetener As New Object

#End Region

#Region "Eventos"

    Public Event evtClienteConectado_CambioEstado(ByVal IdConexion As Integer, ByVal DireccionIp As String, ByVal Estado As ITransActTCPServer.EstadoClienteConectado)
    Public Event evtLlegoMensajeDeCliente(ByVal IdConexion As Integer, ByVal DireccionIp As String, ByVal Mensaje As String, ByVal Cantidad As Integer)
    Public Event evtOcurrioError(ByVal IdConexion As Integer, ByVal DireccionIp As String, ByVal MensajeDeError As String)

#End Region

#Region "Construccion"

    Public Sub New()

        ' The pool starts stopped and the timer stays off until IniciarPool, so no client can be
        ' added before that call.
        _Detenido = True
        ConstruirTimerEstadoConexiones()

    End Sub

    Private Sub ConstruirTimerEstadoConexiones()

        _tmrVerificarEstadoConexiones = New Timers.Timer
        _tmrVerificarEstadoConexiones.Enabled = False
        ' 10 * 1000 = 10000 ms between checks. The Elapsed handler runs on a thread-pool thread,
        ' which is why it takes both locks.
        _tmrVerificarEstadoConexiones.Interval = INTERVALO_SEGUNDOS_VERIFICAR_ESTADO_CONEXIONES * 1000
        _tmrVerificarEstadoConexiones.Stop()
        AddHandler _tmrVerificarEstadoConexiones.Elapsed, AddressOf tmrVerificarEstadoConexiones_Tick

    End Sub

#End Region

#Region "Métodos Públicos"

    Public Sub SetearConfiguracion(ByVal DesactivarMultiThreading As Boolean, ByVal MilisegundosConsumoColas As Integer, ByVal CantMaxEnColas As Integer)

        _DesactivarMultiThreading = DesactivarMultiThreading
        _MilisegundosConsumoColas = MilisegundosConsumoColas
        _CantMaxEnColas = CantMaxEnColas
        ' The values are kept for clients added later and are also pushed to every client already
        ' in the list.
        SyncLock _LockLstClientesConectados
            For Each objCli As absConexion In _LstClientesConectados
                objCli.SetearConfiguracion(_DesactivarMultiThreading, _MilisegundosConsumoColas, _CantMaxEnColas)
            Next
        End SyncLock

    End Sub

    Public Function ListaClientesConectados() As List(Of ITransActTCPServer.DTOTCPServerClienteConectado)

        Dim Lst As New List(Of ITransActTCPServer.DTOTCPServerClienteConectado)
        Try

            If _LstClientesConectados.Count = 0 Then Return Lst

            SyncLock _LockLstClientesConectados

                For Each objCli As absConexion In _LstClientesConectados

                    ' Free slots are left out, so the returned list can be shorter than the pool,
                    ' and its order follows the slot numbers.
                    If objCli.EstaLibre Then Continue For

                    Dim objConexionPersistente As New ITransActTCPServer.DTOTCPServerClienteConectado
                    With objConexionPersistente
                        .Conectado = objCli.EstaConectado
                        .DireccionIP = objCli.DireccionIp
                        .IdConexion = objCli.IdConexion
                        .PuertoOrigen = objCli.PuertoOrigen
                        .TiempoInactivo = objCli.TiempoInactivo
                        .TmstConexion = objCli.TmstConexion
                    End With
                    Lst.Add(objConexionPersistente)

                Next

            End SyncLock

        Catch ex As Exception

        End Try

        ' Any exception is swallowed, so the caller can get a partial or empty list.
        Return Lst

    End Function

    ''' <summary>
    ''' Verifica si un determinado cliente está conectado (identificado por el indice en el pool)
    ''' </summary>
    ''' <param name="IdConexion">Índice de la conexión que desea consultarse</param>
    ''' <returns>Devuelve un valor que indíca si el cliente está conectado</returns>
    ''' <remarks></remarks>
    Public Function EstaConectadoCliente(ByVal IdConexion As Integer) As Boolean
        EstaConectadoCliente = False
        Try
            'Sincronizacion con el método DetenerPool()
            SyncLock _LockDetener

                If _Detenido Then Exit Function

                SyncLock _LockLstClientesConectados

                    ' Ids at or above Count answer False without touching the list.
                    If IdConexion < _LstClientesConectados.Count Then _
                    EstaConectadoCliente = _LstClientesConectados(IdConexion).EstaConectado

                End SyncLock

            End SyncLock
        Catch
        End Try
    End Function

    Private Sub LlegoMensajeDeCliente(ByVal IdConexion As Integer, ByVal DireccionIp As String, ByVal Datos As String, ByVal Cantidad As Integer)
        RaiseEvent evtLlegoMensajeDeCliente(IdConexion, DireccionIp, Datos, Cantidad)
    End Sub

    Private Sub ClienteConectadoCambioEstadoConexion(ByVal IdConexion As Integer, ByVal DireccionIp As String, ByVal Estado As ITransActTCPServer.EstadoClienteConectado)
        RaiseEvent evtClienteConectado_CambioEstado(IdConexion, DireccionIp, Estado)
    End Sub

    Private Sub OcurrioError(ByVal IdConexion As Integer, ByVal DireccionIP As String, ByVal MensajeDeError As String)
        RaiseEvent evtOcurrioError(IdConexion, DireccionIP, MensajeDeError)
    End Sub

    ''' <summary>
    ''' Inicia el pool de clientes conectados para aceptar conexiones
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub IniciarPool()

        Try

            SyncLock _LockDetener

                ' Starting an already running pool does nothing.
                If _Detenido Then
                    _Detenido = False
                    _tmrVerificarEstadoConexiones.Start()
                End If

            End SyncLock

        Catch ex As Exception
            LoguearErrorDePoolDeClientes("ERROR AL INICIAR POOL DE CLIENTES | ERROR=" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Detiene el pool de clientes conectados
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DetenerPool()

        Try

            SyncLock _LockDetener

                If Not _Detenido Then

                    _Detenido = True
                    _tmrVerificarEstadoConexiones.Stop()

                    SyncLock _LockLstClientesConectados

                        For Each objCli As absConexion In _LstClientesConectados
                            objCli.CerrarConexion()
                        Next

                        'Se limpia la lista.
                        _LstClientesConectados.Clear()

                    End SyncLock

                End If

            End SyncLock

        Catch ex As Exception
            LoguearErrorDePoolDeClientes("ERROR AL DETENER POOL DE CLIENTES | ERROR=" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Agrega una conexion al pool de clientes conectados
    ''' </summary>
    ''' <param name="objCli">Cliente a ser conectado.</param>
    ''' <remarks></remarks>
    Public Sub AgregarClienteConectadoAlPool(ByVal objCli As absConexion)

        SyncLock _LockDetener

            ' This check sits outside the Try, so adding to a stopped pool throws to the caller;
            ' any later failure is only logged and the client is left out of the list.
            If _Detenido Then Throw New Exception("NO SE PUEDE AGREGAR CLIENTE A POOL DE CLIENTES DETENIDO")

            SyncLock _LockLstClientesConectados

                Try
                    ' The slot number is also the list index, so entries are never removed one by
                    ' one; a closed connection stays in place until its slot reports EstaLibre and
                    ' is reused.
                    Dim intIdConexionCliente As Integer = ObtenerProximoIdConexionLibre()

                    'Se le asigna un id de conexion al objeto y se lo ubica en la posicion correspondiente dentro de la lista
                    AddHandler objCli.evtLlegoMensaje, AddressOf LlegoMensajeDeCliente
                    objCli.IniciarConexion(intIdConexionCliente)
                    objCli.SetearConfiguracion(_DesactivarMultiThreading, _MilisegundosConsumoColas, _CantMaxEnColas)
                    AgregarClienteConectadoALista(objCli, intIdConexionCliente)
                    ' The state and error handlers are attached only after ConexionEstablecida is
                    ' raised, so that event reaches listeners once, from here. Handlers run while
                    ' both locks are held.
                    ' A listener that throws is logged, and the client still gets its handlers.
                    Try
                        RaiseEvent evtClienteConectado_CambioEstado(objCli.IdConexion, objCli.DireccionIp, ITransActTCPServer.EstadoClienteConectado.ConexionEstablecida)
                    Catch exOyente As Exception
                        LoguearErrorDePoolDeClientes("ERROR EN OYENTE DE CLIENTE CONECTADO | IDCONEXION=" & objCli.IdConexion & " | ERROR=" & exOyente.Message)
                    End Try
                    AddHandler objCli.evtCambioEstadoConexion, AddressOf ClienteConectadoCambioEstadoConexion
                    AddHandler objCli.evtOcurrioError, AddressOf OcurrioError
                Catch ex As Exception
                    ' Only the message handler was attached before anything that can fail, so it
                    ' is the only one removed here.
                    RemoveHandler objCli.evtLlegoMensaje, AddressOf LlegoMensajeDeCliente
                    LoguearErrorDePoolDeClientes("ERROR AL AGREGAR CLIENTE AL POOL | IDCONEXION=" & objCli.IdConexion & " | ERROR=" & ex.Message)
                End Try

            End SyncLock

        End SyncLock

    End Sub


    ''' <summary>
    ''' Envia un mensaje a través de una conexión, identificada por un id de conexión
    ''' </summary>
    ''' <param name="IdConexion">identificador de la conexión</param>
    ''' <param name="Mensaje">mensaje que será enviado</param>
    ''' <returns>Indica si la conexión esta activada o desactivada</returns>
    ''' <remarks></remarks>
    Public Function EnviarMensajeACliente(ByVal IdConexion As Integer, ByVal Mensaje As String) As Boolean
        EnviarMensajeACliente = False
        Try

            'Sincronización con el Método de Detener el pool
            SyncLock _LockDetener

                ' This throw is inside the Try, so sending on a stopped pool is logged and returns
                ' False without throwing to the caller.
                If _Detenido Then Throw New Exception("NO SE PUEDE ENVIAR MENSAJE EN POOL DETENIDO")

                SyncLock _LockLstClientesConectados

                    If IdConexion < _LstClientesConectados.Count Then _
                    EnviarMensajeACliente = _LstClientesConectados(IdConexion).EnviarMensaje(Mensaje)

                End SyncLock

            End SyncLock

        Catch ex As Exception
            LoguearErrorDePoolDeClientes("ERROR AL ENVIAR MENSAJE AL CLIENTE | IDCONEXION=" & IdConexion & " | ERROR=" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Cierra la conexión con un cliente identificado por un id de conexión.
    ''' </summary>
    ''' <param name="IdConexion">id de identificación de la conexión</param>
    ''' <remarks></remarks>
    Public Sub CerrarleConexionACliente(ByVal IdConexion As Integer)
        Try

            SyncLock _LockLstClientesConectados

                ' Only the list lock is taken, so this can run while the pool is stopped; after a
                ' stop the list is empty and nothing is closed.
                If IdConexion < _LstClientesConectados.Count Then
                    _LstClientesConectados(IdConexion).CerrarConexion()
                End If

            End SyncLock

        Catch ex As Exception
            LoguearErrorDePoolDeClientes("ERROR AL CERRARLE CONEXION AL CLIENTE | IDCONEXION=" & IdConexion & " | ERROR=" & ex.Message)
        End Try
    End Sub

    'Cantidad total de mensajes pendientes en las colas de los clientes
    Public Function CantPendiente() As Integer

        If _LstClientesConectados Is Nothing Then Return 0

        CantPendiente = 0
        SyncLock _LockLstClientesConectados

            ' The total also includes whatever free slots still report.
            For Each objCli As absConexion In _LstClientesConectados
                CantPendiente += objCli.CantPendiente()
            Next

        End SyncLock

    End Function

#End Region

#Region "Métodos Privados"

    ''' <summary>
    ''' Returns the first free slot, or Count when none is free. With slots 0 busy, 1 free and 2
    ''' busy it returns 1; with three busy slots it returns 3, and the new client is appended.
    ''' </summary>
    Private Function ObtenerProximoIdConexionLibre() As Integer
        ObtenerProximoIdConexionLibre = -1
        ' This lock and the ones in AgregarClienteConectadoALista are taken again on the thread
        ' that already holds them; Monitor locks are reentrant, so this does not block.
        SyncLock _LockLstClientesConectados
            If _LstClientesConectados.Count > 0 Then
                For intContador As Integer = 0 To _LstClientesConectados.Count - 1
                    If _LstClientesConectados(intContador).EstaLibre Then
                        ObtenerProximoIdConexionLibre = intContador
                        Exit For
                    End If
                Next
            End If
            If ObtenerProximoIdConexionLibre = -1 Then ObtenerProximoIdConexionLibre = _LstClientesConectados.Count
        End SyncLock
    End Function

    Private Sub AgregarClienteConectadoALista(ByVal objCli As absConexion, ByVal IdConexion As Integer)

        SyncLock _LockDetener

            If _Detenido Then Throw New Exception("NO SE PUEDE AGREGAR CLIENTE EN POOL DETENIDO")

            SyncLock _LockLstClientesConectados
                If IdConexion < _LstClientesConectados.Count Then
                    _LstClientesConectados(IdConexion) = objCli
                Else
                    _LstClientesConectados.Add(objCli)
                End If
            End SyncLock

        End SyncLock

    End Sub

    Private Sub tmrVerificarEstadoConexiones_Tick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        ' Every path that takes both locks takes _LockDetener first and the list lock second. Keep
        ' that order in new code, or a stop running alongside a tick or an add can deadlock.
        SyncLock _LockDetener

            ' A tick that was already queued when DetenerPool stopped the timer ends here and does
            ' nothing.
            If _Detenido Then Exit Sub

            SyncLock _LockLstClientesConectados

                Try

                    If _LstClientesConectados.Count > 0 Then
                        'Se controla si algún cliente lleva más del tiempo máximo de inactividad, en cuyo caso se le cerrará
                        'la conexión, para así evitar que queden conexiones zombies.
                        For intContador As Integer = 0 To _LstClientesConectados.Count - 1
                            ' Free slots are skipped so an already closed connection is not closed
                            ' again.
                            If Not _LstClientesConectados(intContador).EstaLibre Then
                                ' DateDiff returns seconds here, and the result
                                ' is compared with 10 * 60 = 600. A connection is closed only
                                ' after more than 600 seconds without activity.
                                Dim intSegundosInactivo As Long = DateDiff(DateInterval.Second, _LstClientesConectados(intContador).TiempoInactivo, Date.Now)

                                'Si pasaron más de 10 minutos sin actividad, se cierra la conexión
                                If intSegundosInactivo > (MINUTOS_TIEMPO_MAXIMO_MINUTOS_INACTIVIDAD * 60) Then
                                    _LstClientesConectados(intContador).CerrarConexion() 'Aca tengo el objeto que representa la conexion asincronica
                                End If
                            End If
                        Next
                    End If

                Catch

                End Try

            End SyncLock

        End SyncLock

    End Sub

    Private Sub LoguearErrorDePoolDeClientes(ByVal Mensaje As String)
        ' An id of -1 and the pool name in place of an IP let listeners tell pool-level errors
        ' apart from errors on a single connection.
        OcurrioError(-1, NOMBRE_POOL_PARA_LOGS, Mensaje)
    End Sub

#End Region

End Class
