Public Class POSHandShake

#Region "Variables"
    Private Shared instance As POSHandShake

    Dim WithEvents tmrNegociacion As New Timers.Timer
    Private INTERVALO_MILISEGUNDOS_NEGOCIACION As Integer = 500
    Private TIMEOUT_SEGUNDOS_NEGOCIACION_POS As Integer = 40
    Private INTERVALO_MILISEGUNDOS_REINTENTO_CONEXION As Integer = 1000

    Private ListaDePOSNegociacion As New List(Of POS)
    Private ListaDePOSEnNegociacion As New List(Of POS)       ' Hay veces que un POS se reinicia cuando se esta negociando. Esta lista la llena el propio POS al solicitar la negociacion.

    Dim TmrNegociacionEjec As Boolean
    Dim Inicio As Date
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Only GetInstance creates the object, and the timer starts at once.
    ''' </summary>
    Private Sub New()
        tmrNegociacion.Interval = INTERVALO_MILISEGUNDOS_NEGOCIACION
        Iniciar()
    End Sub
#End Region

#Region "Métodos"
    Public Shared Function GetInstance() As POSHandShake
        If (instance Is Nothing) Then
            instance = New POSHandShake
        End If
        Return instance
    End Function

    Public Sub Detener()
        tmrNegociacion.Stop()
    End Sub

    Public Sub Iniciar()
        tmrNegociacion.Start()
    End Sub

    Public Sub AgregarPOSAColaDeNegociacion(ByVal objPos As POS)
        SyncLock ListaDePOSNegociacion
            ' Si ya esta en la cola, no la agrega.
            For Each PosAux In ListaDePOSNegociacion
                ' Duplicates are matched by COM port, not by object, so a new POS object for the same
                ' port is not queued.
                If PosAux.PuertoCom = objPos.PuertoCom Then
                    Exit Sub
                End If
            Next

            ' Si ya se esta negociando, reinicia el tiempo.
            SyncLock ListaDePOSEnNegociacion
                For Each POSEnNegociacion As POS In ListaDePOSEnNegociacion
                    If POSEnNegociacion.PuertoCom = objPos.PuertoCom Then
                        ' Restarting Inicio extends the retry loop of the terminal now negotiating, since
                        ' each retry measures the 40-second limit from Inicio. A request at second 39
                        ' gives it about 40 seconds more.
                        Inicio = Now
                        Exit Sub
                    End If
                Next
            End SyncLock

            ListaDePOSNegociacion.Add(objPos)
        End SyncLock
    End Sub

    Private Sub ConsumirListaDeNegociacionConHard() Handles tmrNegociacion.Elapsed
        ' El Timer se dispara cada 500 milisegundos pero esto puede tardar mas, por lo que el Timer vuelve a ejecutar esta misma rutina.
        SyncLock ListaDePOSNegociacion
            If TmrNegociacionEjec Then
                Exit Sub
            Else
                TmrNegociacionEjec = True
            End If
        End SyncLock

        Try
            ' Recorre una lista de negociación y va consultando a las POS ubicadas por componente.
            Dim POSDeLaCola As POS = Nothing
            SyncLock ListaDePOSNegociacion
                If ListaDePOSNegociacion.Count > 0 Then
                    ' At most one terminal leaves the queue per tick, taken in arrival order.
                    POSDeLaCola = ListaDePOSNegociacion.Item(0)
                End If
                ' With an empty queue this removes Nothing, which finds no match and leaves the
                ' list unchanged.
                ListaDePOSNegociacion.Remove(POSDeLaCola)               ' Lo removemos de la cola y lo hacemos de adentro del SyncLok.
            End SyncLock

            If Not IsNothing(POSDeLaCola) Then
                NegociarConHard(POSDeLaCola)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            TmrNegociacionEjec = False
        End Try
    End Sub

    Private Sub NegociarConHard(ByVal objPOS As POS)
        Try
            Inicio = Now
            SyncLock ListaDePOSEnNegociacion                         ' Indica que esta POS se está negociando para copntrolar cuándo puede salir del proceso.
                ' Registered before the first Conectar so that a request arriving meanwhile
                ' restarts the time rather than queueing the terminal again.
                ListaDePOSEnNegociacion.Add(objPOS)
            End SyncLock

            ' Trata de conectar con un timeout de 40 segundos.
            Do
                If objPOS.Conectar() Then
                    ' Logre la conexion
                    Exit Do
                Else
                    ' Espera 1 segundo para reintentar.
                    If DateDiff(DateInterval.Second, Inicio, Now) > TIMEOUT_SEGUNDOS_NEGOCIACION_POS Then
                        Exit Do
                    Else
                        ' The wait blocks the thread running this tick.
                        Threading.Thread.Sleep(INTERVALO_MILISEGUNDOS_REINTENTO_CONEXION)
                    End If
                End If
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            SyncLock ListaDePOSEnNegociacion
                ' Once removed, a later request for this port is queued again instead of only
                ' restarting the time.
                ListaDePOSEnNegociacion.Remove(objPOS)
            End SyncLock
        End Try
    End Sub
#End Region

End Class
