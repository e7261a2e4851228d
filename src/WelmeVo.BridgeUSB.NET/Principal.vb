''' <summary>
''' Start of the bridge program. With the argument /servicio it runs under the service host
''' (mono-service on Mono, where Environment.UserInteractive is always False); otherwise it runs
''' as a desktop program with its tray icon and main window.
''' </summary>
Module Principal

    Public Const NombreAplicacion As String = "WelmeVoBridgeUSBNET"
    ' The folder under CommonApplicationData where updates are downloaded; the launcher reads the same one.
    Public Const NombreCarpetaDescarga As String = "TransactBridgeActualizaciones"
    Public Const NombreLauncher As String = "WelmeVo.BridgeUSB.NET.Launcher"

    Public ObjBridge As Bridge

    <STAThread()> _
    Public Sub Main(ByVal args As String())
        If args.Contains("/servicio", StringComparer.OrdinalIgnoreCase) Then
            ServicioWelmeVoBridge.InciarServicio()
        Else
            ObjBridge = New Bridge()
            ObjBridge.IniciarConGUI()
        End If
    End Sub

End Module
