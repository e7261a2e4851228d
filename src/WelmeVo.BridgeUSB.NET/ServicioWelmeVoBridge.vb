Imports System.ServiceProcess

Public Class ServicioWelmeVoBridge
    Inherits ServiceBase

    Public Sub New()
        InitializeComponent()
        ' Without it the service control manager never calls OnShutdown.
        Me.CanShutdown = True
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    '-------------------------------------------------------------------------------------------------------------------------

    '--- INICIAR EL SERVICIO DE WINDOWS ----------------------------------------------------------------------------------------
    <MTAThread()> _
    Public Shared Sub InciarServicio()
        '--- ESTE PROCEDIMIENTO HACE QUE EL CONECTOR USB SE EJECUTE COMO SERVICIO --------------------------------------
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ' More than one service can be put in the ServiceBase array
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ServicioWelmeVoBridge}
        ' Run blocks the calling thread until every service in the array has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    '-------------------------------------------------------------------------------------------------------------------------

    Private components As System.ComponentModel.IContainer


    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ServiceName = ""
    End Sub

    '-------------------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub OnStart(ByVal args() As String)

        ' Creating the bridge sits inside the Try, so a constructor failure is logged the same way
        ' as a startup failure.
        Try
            '--- INICIA EL SERVICIO -------------------------------------------------------------------------------------
            ObjBridge = New Bridge()
            ObjBridge.IniciarServicio()

        Catch ex As Exception
            ' The error is written to the event log before rethrowing. The service control manager
            ' then reports the start as failed and runs no OnStop.
            GuardarVisorDeEventos(ex.Message)
            Throw ex
        End Try

    End Sub

    '-------------------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub OnStop()
        '--- DETIENE EL SERVICIO ------------------------------------
        If Not IsNothing(ObjBridge) Then ObjBridge.DetenerServicio()

    End Sub

    '-------------------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub OnShutdown()
        '--- DETIENE EL SERVICIO ------------------------------------
        If Not IsNothing(ObjBridge) Then ObjBridge.DetenerServicio()

    End Sub

    Private Sub GuardarVisorDeEventos(ByVal ErrorMsj As String)
        ' Failures here, such as an unregistered source or missing rights, are swallowed so they
        ' cannot replace the startup exception being rethrown.
        Try
            Using objVisorDeEventos As New System.Diagnostics.EventLog()
                ' Writing under this source needs the source to be registered already, or rights to
                ' create it.
                objVisorDeEventos.Source = NombreAplicacion
                objVisorDeEventos.WriteEntry(ErrorMsj, EventLogEntryType.Error)
            End Using
        Catch ex As Exception

        End Try
    End Sub

End Class
