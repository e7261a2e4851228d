' Buffers objects in a bounded first-in, first-out queue and delivers them to subscribers of
' evtElementoConsumidoDeCola from a dedicated high-priority loop thread. Iniciar must run before
' AgregarElementoACola, which throws while the queue is stopped or full. Each loop pass takes at
' most one item, dispatches it inline or through the thread pool, then sleeps the configured
' interval. A timer firing every two seconds recreates the loop thread if it has ended while the
' queue is running. Detener lets the loop drain before falling back to aborting it.
Imports System.Threading
Imports System.Timers

Public Class ColaAutomatica


    Private Const DEFAULT_MILISEGUNDOS_CONSUMO_COLA As Integer = 5
    Private Const DEFAULT_CANT_MAX_COLA As Integer = 5000
    Private Const DEFAULT_MILISEGUNDOS_REINICIAR As Integer = 2000

    Private _IntervaloMilisegundosConsumoAutomatico As Integer = DEFAULT_MILISEGUNDOS_CONSUMO_COLA
    Private _CantMaximaElementosEnCola As Integer = DEFAULT_CANT_MAX_COLA
    Private _DesactivarMultiThreading As Boolean
    Private _Descripcion As String

    Private _Cola As New Queue
    ''' <summary>
    ''' Guarded by _LockDetener in Iniciar, Detener and AgregarElementoACola, but read without a
    ''' lock by the loop and the timer.
    ''' </summary>
    Private _Detenido As Boolean = True

    Private _thBucle As Thread
    Private WithEvents _TmrReiniciar As System.Timers.Timer

    Private _LockCola As New Object
    Private _LockDetener As New Object
    Private _LockTmrReiniciar As New Object


    Public Event evtElementoConsumidoDeCola(ByVal obj As Object)
    Public Event evtOcurrioErrorEnCola(ByVal MensajeDeError As String)


    Public Sub New()
        _Detenido = True
    End Sub

    Private Sub ConstruirThreadBucle()
        _thBucle = New Thread(New ThreadStart(AddressOf Bucle))
        _thBucle.Priority = ThreadPriority.Highest
        _thBucle.Start()
    End Sub

    Private Sub ConstruirTimerReinicio()
        _TmrReiniciar = New System.Timers.Timer
        _TmrReiniciar.Interval = DEFAULT_MILISEGUNDOS_REINICIAR
        _TmrReiniciar.Enabled = True
        _TmrReiniciar.Start()
    End Sub

    Private Sub DestruirThreadBucle()
        Dim Contador As Integer = 10000
        ' Gives the loop up to 10000 one-millisecond sleeps to finish delivering pending items.
        ' Because _Detenido is already set, the loop exits once the queue is empty.
        While _thBucle.ThreadState <> ThreadState.Stopped AndAlso Contador > 0
            Thread.Sleep(1)
            Contador -= 1
        End While
        If _thBucle.ThreadState <> ThreadState.Stopped Then
            _thBucle.Abort()
        End If
    End Sub

    Public Sub Iniciar()
        SyncLock _LockDetener
            If _Detenido Then
                _Detenido = False
                ConstruirThreadBucle()
                ConstruirTimerReinicio()
            End If
        End SyncLock
    End Sub

    Public Sub Detener()
        SyncLock _LockDetener
            If Not _Detenido Then
                _TmrReiniciar.Stop()
                _Detenido = True
                DestruirThreadBucle()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Nothing here is locked, so the loop thread and later enqueues pick up new values on their
    ''' next read.
    ''' </summary>
    Public Sub SetearConfiguracion(ByVal Descripcion As String, ByVal DesactivarMultiThreading As Boolean, ByVal IntervaloMilisegundosConsumoAutomatico As Integer, ByVal CantMaximaElementosEnCola As Integer)
        _IntervaloMilisegundosConsumoAutomatico = IntervaloMilisegundosConsumoAutomatico
        _CantMaximaElementosEnCola = CantMaximaElementosEnCola
        _DesactivarMultiThreading = DesactivarMultiThreading
        _Descripcion = Descripcion
    End Sub

    Public Sub AgregarElementoACola(ByVal Elemento As Object)
        SyncLock _LockDetener
            If _Detenido Then Throw New Exception("NO SE PUEDE AGREGAR ELEMENTO A COLA DETENIDA")
        End SyncLock

        Dim xError As Boolean = False

        SyncLock _LockCola

            ' With the default maximum of 5000, an item arriving while 5000 are pending is
            ' rejected. The exception is raised only after the lock is released.
            If _Cola.Count >= _CantMaximaElementosEnCola Then
                xError = True
            Else
                _Cola.Enqueue(Elemento)
            End If

        End SyncLock

        If xError Then Throw New InsufficientExecutionStackException("CANT=" & _Cola.Count & " | MAX=" & _CantMaximaElementosEnCola)
    End Sub

    Public Function CantidadPendienteEnCola() As Integer
        Dim Cantidad As Integer = 0
        SyncLock _LockCola
            Cantidad = _Cola.Count
        End SyncLock
        Return Cantidad
    End Function

    Private Sub Bucle()
        Try
            While True

                Try
                    ConsumirCola()
                    Thread.Sleep(_IntervaloMilisegundosConsumoAutomatico)
                    ' The loop ends only when stopped and empty, so items still pending at Detener
                    ' are delivered first, one per interval.
                    If _Detenido AndAlso CantidadPendienteEnCola() = 0 Then Exit While
                Catch
                End Try
            End While
        Catch
        End Try
    End Sub

    Private Sub ConsumirCola()
        Dim Elemento As Object = Nothing

        SyncLock _LockCola
            Try
                ' One item per pass means throughput is capped by the sleep. With the 5 ms
                ' default, that is at most about 200 items per second.
                If _Cola.Count > 0 Then Elemento = _Cola.Dequeue
            Catch
            End Try

            If Not IsNothing(Elemento) Then

                ' Inline delivery runs while _LockCola is held, so items arrive strictly in order
                ' and enqueuers wait for the handler. Pool delivery returns at once but gives no
                ' ordering.
                If _DesactivarMultiThreading Then
                    ConsumirElemento(Elemento)
                Else
                    ThreadPool.QueueUserWorkItem(AddressOf ConsumirElemento, Elemento)
                End If

            End If
        End SyncLock
    End Sub

    Private Sub ConsumirElemento(ByVal arg As Object)
        ' A listener's exception is reported through evtOcurrioErrorEnCola, so it neither ends
        ' the process on a pool thread nor drops the item unnoticed on the worker thread.
        Try
            RaiseEvent evtElementoConsumidoDeCola(arg)
        Catch ex As Exception
            RaiseEvent evtOcurrioErrorEnCola("ERROR AL CONSUMIR ELEMENTO DE COLA " & _Descripcion & " | ERROR=" & ex.Message)
        End Try
    End Sub

    Private Sub _TmrReiniciar_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _TmrReiniciar.Elapsed

        If Not _thBucle Is Nothing Then
            ' Elapsed can run on several pool threads at once. This lock stops two overlapping
            ' ticks from both building a new loop thread. The _Detenido check keeps a stopped
            ' queue from being revived.
            SyncLock _LockTmrReiniciar
                If _thBucle.ThreadState = ThreadState.Stopped Then
                    If _Detenido Then Exit Sub
                    ConstruirThreadBucle()
                End If
            End SyncLock
        End If
    End Sub

End Class
