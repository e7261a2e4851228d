Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports NetFwTypeLib
Imports Microsoft.Win32

<RunInstaller(True)> Public Class InstalacionPersonalizada
    Inherits System.Configuration.Install.Installer

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Batch script inside the Verifone driver folder that Commit runs when the
    ''' InstalaDriverVerifone parameter is "1".
    ''' </summary>
    Private Const INSTALAR As String = "silent.bat" 'el script que carga los drivers
    ''' <summary>
    ''' Appended directly to the install folder, which has no trailing separator, giving for example
    ''' "C:\Prog" &amp; "/Drivers/Verifone/" &amp; "silent.bat" =
    ''' "C:\Prog/Drivers/Verifone/silent.bat"; Windows accepts the mixed separators.
    ''' </summary>
    Private Const CARPETADRIVERSVERIFONE As String = "/Drivers/Verifone/"

#Region "Actualizar"
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub
#End Region

    ''' <summary>
    ''' Runs after the files are copied: saves the setup parameters through Configuracion, opens
    ''' both TCP ports, optionally starts the driver script, registers the launcher to start at
    ''' logon, grants folder rights and then starts the launcher.
    ''' </summary>
    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        Try
            Dim psi As New ProcessStartInfo

            ' The install folder and launcher path both derive from this value, e.g.
            ' "C:\Prog\App.exe" gives "C:\Prog" and "C:\Prog\" & NombreLauncher & ".exe".
            Dim RutaEjecutablePorDefecto As String = Context.Parameters.Item("AssemblyPath") 'en algunos casos esta propiedad puede no estar poblada en install util
            Dim CarpetaInstalacion As String = Path.GetDirectoryName(RutaEjecutablePorDefecto)
            Dim rutaEjecutableLauncher As String = CarpetaInstalacion & Path.DirectorySeparatorChar & NombreLauncher & ".exe"

            ' Defaults used when the setup parameters leave a port empty; they still get firewall
            ' rules further down.
            Dim PuertoBridgeUSB As Integer = 2986
            Dim PuertoImpresion As Integer = 2987

            Dim InstalarComoServicio As Boolean = False

            'comprobamos que el puerto se definio en alguno de los dos textbox
            Dim CambioPuertoBridge As Boolean = Context.Parameters.Item("PuertoBridge") <> "" AndAlso Context.Parameters.Item("PuertoBridge") > 0
            ' The parameter strings are compared with numbers through late-bound conversion, so a
            ' non-numeric value throws and the outer Catch reports it. A print port of "1" keeps
            ' 2987, while the bridge port only needs to be above 0.
            Dim CambioPuertoImpresion As Boolean = Context.Parameters.Item("PuertoImpresion") <> "" AndAlso Context.Parameters.Item("PuertoImpresion") > 1
            Dim InstalarDrivers As Boolean = Context.Parameters.Item("InstalaDriverVerifone") <> "" AndAlso Context.Parameters.Item("InstalaDriverVerifone").Equals("1")
            ' IIf picks 1 only for the exact string "1"; anything else, including empty, stores 0.
            Dim ActualizacionTipo As Integer = IIf(Context.Parameters.Item("ActualizarManual") <> "" AndAlso Context.Parameters.Item("ActualizarManual").Equals("1"), 1, 0)

            Dim ModoInactivo As Boolean = IIf(Context.Parameters.Item("InstalarInactivo") <> "" AndAlso Context.Parameters.Item("InstalarInactivo").Equals("1"), True, False)

            ' Only ports that were given are written; the update type and inactive mode below are
            ' always written.
            If CambioPuertoBridge = True Then
                PuertoBridgeUSB = Context.Parameters.Item("PuertoBridge")
                Configuracion.GuardarPuertoBridgeUSB(PuertoBridgeUSB, RutaEjecutablePorDefecto)
            End If
            If CambioPuertoImpresion = True Then
                PuertoImpresion = Context.Parameters.Item("PuertoImpresion")
                Configuracion.GuardarPuertoImpresion(PuertoImpresion, RutaEjecutablePorDefecto)
            End If
            Configuracion.GuardarActualizacionTipo(ActualizacionTipo, RutaEjecutablePorDefecto)
            Configuracion.GuardarModoInactivo(ModoInactivo, RutaEjecutablePorDefecto)

            'Abrimos los puertos en el firewall para que no le pida permiso al usuario
            AbrirPuertoFirewall(PuertoBridgeUSB, NombreAplicacion & " - Bridge USB")
            ' Runs whether or not the ports changed, so a default port also gets its rule.
            AbrirPuertoFirewall(PuertoImpresion, NombreAplicacion & " - Impresion")

            'Si hay que instalar los drivers, copiamos las dll al sistema e invocamos a los drivers
            If InstalarDrivers = True Then
                'En Windows XP, Vista y Windows 7 hay que copiar la dll de verifone a system32
                If Environment.OSVersion.Version.Major = 5 Or Environment.OSVersion.Version.Major = 6 Then
                    ' Only OS major versions 5 and 6 get the DLL copied; the True argument
                    ' overwrites an existing copy.
                    File.Copy(CarpetaInstalacion & CARPETADRIVERSVERIFONE & "DIFxAPI.dll", Environment.SystemDirectory & "/DIFxAPI.dll", True)
                End If
                ' The script is started without waiting for it to finish, so Commit continues
                ' while the drivers install.
                psi.FileName = CarpetaInstalacion & CARPETADRIVERSVERIFONE & INSTALAR
                psi.UseShellExecute = False
                psi.CreateNoWindow = True
                Process.Start(psi)
            End If

            'Par instalar como servicio ahora no lo utilizamos
            If InstalarComoServicio = True Then
                Dim objInstalador As New InstalarServicio
                Dim MensajeError As String = ""
                Dim Instalado As Boolean = objInstalador.InstallService(RutaEjecutablePorDefecto, NombreAplicacion, NombreAplicacion, MensajeError)
                If Instalado = True Then
                    Dim s As New ServiceController(NombreAplicacion)
                    s.Start()
                Else
                    MsgBox(MensajeError, MsgBoxStyle.Critical)
                End If
            Else
                ' Creamos el registro para que cada vez que se inicie Windows lance la aplicación
                CrearRegistroInicio(rutaEjecutableLauncher)
                Dim NombreCarpetaEnLocalApp As String = NombreCarpetaDescarga
                ' Shared data folder for all users, e.g.
                ' CommonApplicationData\NombreCarpetaDescarga; it gets full control for Users.
                Dim RutaCarpetaEnLocalApp As String = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & Path.DirectorySeparatorChar & NombreCarpetaEnLocalApp
                Try
                    If Not Directory.Exists(RutaCarpetaEnLocalApp) Then
                        Directory.CreateDirectory(RutaCarpetaEnLocalApp)
                    End If
                    AsignarPermisosACarpeta(RutaCarpetaEnLocalApp)
                    ' The program folder, whose launcher the Run key starts for every user, is only
                    ' read and run by users, never written.
                    AsignarPermisosACarpeta(CarpetaInstalacion, FileSystemRights.ReadAndExecute)
                Catch ex As Exception
                    ' This exception is caught by the outer handler, which shows it, so the
                    ' launcher is not started when permissions fail.
                    Throw New Exception("No se pudieron asignar permisos a los directorios: " & vbCrLf & CarpetaInstalacion & vbCrLf & RutaCarpetaEnLocalApp & vbCrLf & "Compruebe que existan y que tengan permisos suficientes")
                End Try

                ' Lanzamos la aplicación
                Dim p As New System.Diagnostics.Process()
                ' The working directory is set to the install folder so the launcher resolves
                ' relative paths there rather than in the installer's directory.
                p.StartInfo.FileName = rutaEjecutableLauncher
                p.StartInfo.WorkingDirectory = CarpetaInstalacion
                p.StartInfo.UseShellExecute = False
                p.StartInfo.CreateNoWindow = True
                p.Start()
            End If

        Catch ex As Exception
            ' Errors only produce a message box; setup is not rolled back.
            MsgBox(ex.Message)
        End Try

        ' Outside the Try, so the base commit always runs even after an error above.
        MyBase.Commit(savedState)
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        ' The base uninstall runs first and the service or startup cleanup follows.
        MyBase.Uninstall(savedState)

        Try
            Dim ServicioInstalado As New System.ServiceProcess.ServiceController(NombreAplicacion)
            Try
                ' Probamos si hay un servicio para pararlo
                If ServicioInstalado.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    ServicioInstalado.Stop()
                End If
            Catch ex As Exception
                ServicioInstalado = Nothing
            End Try

            ' A controller that survived means a service exists, so it is removed; otherwise the
            ' application ran from the Run key.
            If Not IsNothing(ServicioInstalado) Then
                Dim objInstalador As New InstalarServicio
                Dim MensajeError As String = ""
                objInstalador.UnInstallService(NombreAplicacion, MensajeError)
            Else
                ' Si no hay ningún servicio cerramos el ejecutable si se está ejecutando y borramos el registro de Windows 
                CerrarProceso()
                EliminarRegistroInicio()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the value that CrearRegistroInicio writes under the same name; a missing value or
    ''' key raises an exception that is only shown to the user.
    ''' </summary>
    Private Shared Sub EliminarRegistroInicio()
        Try
            'eliminamos una posible entrada en el registro para que se cargue al iniciar el sistema
            My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True).DeleteValue(NombreAplicacion)
        Catch ex As Exception
            MessageBox.Show("Error eliminando registro SOFTWARE\Microsoft\Windows\CurrentVersion\Run\" & NombreAplicacion & vbCrLf & "Detalle: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A value in the machine-wide Run key starts the launcher at each user's logon; the key is
    ''' opened writable so SetValue can store the path.
    ''' </summary>
    Private Shared Sub CrearRegistroInicio(ByVal RutaEjecutableAplicacion As String)
        Try
            'creamos una entrada en el registro para que cargue la aplicación al inciar el sistema
            My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True).SetValue(NombreAplicacion, RutaEjecutableAplicacion)
        Catch ex As Exception
            MessageBox.Show("Error creando registro S \" & NombreAplicacion & " con valor" & RutaEjecutableAplicacion & vbCrLf & "Detalle: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Matches processes by NombreAplicacion as the process name; each one is given up to 5 seconds
    ''' to exit after Kill. Any exception ends the loop silently, so later processes are left
    ''' running.
    ''' </summary>
    Private Shared Sub CerrarProceso()
        ' Si hay procesos, las cerramos
        Try
            For Each p As Process In Process.GetProcessesByName(NombreAplicacion)
                p.Kill()
                p.WaitForExit(5000)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Uses the Windows Firewall COM manager to add a TCP rule for every address scope to the
    ''' current profile's globally open ports. Failures are swallowed, so setup continues without
    ''' the rule.
    ''' </summary>
    Private Sub AbrirPuertoFirewall(ByVal Puerto As Integer, ByVal Nombre As String)
        Try
            Dim fwMgr As INetFwMgr = CType(CreateObject("HNetCfg.FwMgr"), INetFwMgr)
            Dim ports As INetFwOpenPorts = fwMgr.LocalPolicy.CurrentProfile.GloballyOpenPorts
            Dim item As INetFwOpenPort = CType(CreateObject("HNetCfg.FWOpenPort"), INetFwOpenPort)

            item.Protocol = NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_TCP
            item.Name = Nombre
            item.Port = Puerto
            item.Enabled = True
            item.Scope = NET_FW_SCOPE_.NET_FW_SCOPE_ALL

            ports.Add(item)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds an Allow rule for the built-in Users group with the given rights, full control by
    ''' default. It returns True whenever it finishes, and failures surface as exceptions to the
    ''' caller.
    ''' </summary>
    Private Function AsignarPermisosACarpeta(ByVal dir As String, Optional ByVal derechos As FileSystemRights = FileSystemRights.FullControl) As Boolean

        Dim dInfo As New DirectoryInfo(dir)
        Dim Segur As DirectorySecurity
        Dim regla As AccessRule

        ' The well-known SID is used instead of a group name, so it resolves the same way on
        ' localized Windows.
        Dim sidUsuarios As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)

        Segur = dInfo.GetAccessControl
        ' ContainerInherit and ObjectInherit pass the rule to subfolders and files, but
        ' NoPropagateInherit limits it to the folder's direct children.
        regla = New FileSystemAccessRule(sidUsuarios, derechos, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow)

        Dim fue_modificada As Boolean
        ' Add merges the rights into an existing matching rule for the same group instead of
        ' replacing the ACL.
        Segur.ModifyAccessRule(AccessControlModification.Add, regla, fue_modificada)
        ' Nothing changes on disk until the modified security object is written back here.
        dInfo.SetAccessControl(Segur)
        Return True
    End Function
End Class
