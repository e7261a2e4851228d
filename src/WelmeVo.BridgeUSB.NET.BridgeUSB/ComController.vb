Imports System.IO.Ports

''' <summary>
''' Singleton that watches the serial ports of the machine. It polls the port names on a timer
''' and raises PuertoConectado or PuertoDesconectado with n for each "COMn" that appears or goes
''' while it runs.
''' </summary>
Public Class ComController

    Private Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

#Region "EVENTOS"
    Public Event PuertoConectado(ByVal Puerto As Short)
    Public Event PuertoDesconectado(ByVal Puerto As Short)
#End Region

#Region "ATRIBUTOS DE CLASE"
    Private Shared instance As ComController

    Const PREFIJO_NOMBRE_PUERTO As String = "COM"
    Const INTERVALO_MILISEGUNDOS_REVISION_PUERTOS As Integer = 1000

    Private WithEvents tmrRevisarPuertos As New Timers.Timer
    Private PuertosPresentes As New List(Of Short)
    Private RevisionEnEjecucion As Boolean
#End Region

#Region "PATRON SINGLETON"
    ''' <summary>
    ''' The ports present now are the starting point, so only later changes raise events. The
    ''' timer starts here, like the other controllers.
    ''' </summary>
    Private Sub New()
        tmrRevisarPuertos.Interval = INTERVALO_MILISEGUNDOS_REVISION_PUERTOS
        PuertosPresentes = ObtenerPuertos()
        Iniciar()
    End Sub

    Public Shared Function GetInstance() As ComController
        If instance Is Nothing Then instance = New ComController
        Return instance
    End Function
#End Region

#Region "METODOS_PUBLICOS"
    Public Sub Iniciar()
        tmrRevisarPuertos.Start()
    End Sub

    Public Sub Detener()
        tmrRevisarPuertos.Stop()
    End Sub
#End Region

#Region "METODOS_PRIVADOS"
    Private Sub tmrRevisarPuertos_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles tmrRevisarPuertos.Elapsed
        If RevisionEnEjecucion Then Exit Sub
        Try
            RevisionEnEjecucion = True
            RevisarPuertos()
        Catch ex As Exception
            log.Error("Error revisando puertos serie: " & ex.Message, ex)
        Finally
            RevisionEnEjecucion = False
        End Try
    End Sub

    Private Sub RevisarPuertos()
        Dim Actuales As List(Of Short) = ObtenerPuertos()
        Dim Anteriores As List(Of Short) = PuertosPresentes
        PuertosPresentes = Actuales

        For Each Puerto In Anteriores.Except(Actuales).ToList
            RaiseEvent PuertoDesconectado(Puerto)
        Next
        For Each Puerto In Actuales.Except(Anteriores).ToList
            RaiseEvent PuertoConectado(Puerto)
        Next
    End Sub

    ''' <summary>
    ''' Names that are not "COMn" are left out.
    ''' </summary>
    Private Function ObtenerPuertos() As List(Of Short)
        Dim Lista As New List(Of Short)
        Dim Nro As Short
        For Each Nombre As String In SerialPort.GetPortNames
            Nombre = Nombre.Trim.ToUpper
            If Nombre.StartsWith(PREFIJO_NOMBRE_PUERTO) AndAlso Short.TryParse(Nombre.Substring(PREFIJO_NOMBRE_PUERTO.Length), Nro) Then
                If Not Lista.Contains(Nro) Then Lista.Add(Nro)
            End If
        Next
        Return Lista
    End Function
#End Region

End Class
