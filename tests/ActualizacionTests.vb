Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Reflection.Emit
Imports ICSharpCode.SharpZipLib.Zip
Imports WelmeVo.BridgeUSB.NET.Actualizacion
Imports WelmeVo.Common.Cryptography
Imports WelmeVo.Stubs
Imports Xunit

Public Class ActualizacionTests
    Implements IDisposable

    ''' <summary>
    ''' The same name makes up NAME_VVVVVV.zip, the bridge executable and its .config, and the
    ''' NAME.confirmar marker.
    ''' </summary>
    Private Const Programa As String = "WelmeVoBridgeUSBNET"
    Private Shared ReadOnly Datos As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
    Private Shared ReadOnly Privada As String = Path.Combine(Datos, "actualizacion_privada.pem")
    Private Shared ReadOnly Publica As String = Path.Combine(Datos, "actualizacion_publica.pem")
    Private Shared ReadOnly ProgramData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

    Private ReadOnly _Temporal As String = Path.Combine(Path.GetTempPath(), "actualizacion" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _Carpeta As String = "WelmeVoPrueba" & Guid.NewGuid().ToString("N")
    Private ReadOnly _Eventos As New List(Of String)
    Private ReadOnly _Excepciones As New List(Of Exception)
    Private WithEvents _Hilo As HiloActualizacion
    Private _Servidor As ServidorActualizaciones
    Private _Puerto As Integer

    Public Sub New()
        Directory.CreateDirectory(_Temporal)
        ' Binding port 0 lets the system choose a free port, and the listener is stopped at once
        ' so ServidorActualizaciones can bind it; in tests that start no server, nothing listens
        ' there, so requests fail.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        _Puerto = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _Hilo IsNot Nothing Then _Hilo.Terminar()
        If _Servidor IsNot Nothing Then _Servidor.Detener()
        For Each d In {_Temporal, Path.Combine(ProgramData, _Carpeta)}
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
    End Sub

    Private Sub Registrar(texto As String)
        SyncLock _Eventos
            _Eventos.Add(texto)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each handler records one token, "hay:&lt;bool&gt;", "guardar:&lt;mode&gt;:&lt;hour&gt;",
    ''' "log" or "aviso", so tests can compare exact event sequences.
    ''' </summary>
    Private Sub Hay(HoraEncontrada As Boolean) Handles _Hilo.HayActualizacionDisponibleEventHandler
        Registrar("hay:" & HoraEncontrada)
    End Sub
    Private Sub Guardar(Modo As Integer, Hora As String) Handles _Hilo.GuardarDatosActualizacionHandler
        Registrar("guardar:" & Modo & ":" & Hora)
    End Sub
    ''' <summary>
    ''' The exception is stored before "log" is recorded, so a test that has seen "log" can read its
    ''' exception.
    ''' </summary>
    Private Sub Log(mensaje As String, ex As Exception) Handles _Hilo.GrabarLog
        SyncLock _Eventos
            _Excepciones.Add(ex)
        End SyncLock
        Registrar("log")
    End Sub
    Private Sub Aviso() Handles _Hilo.AvisoDeFalloEnConexion
        Registrar("aviso")
    End Sub

    ''' <summary>
    ''' Gives a copy, so callers can enumerate it while handlers keep adding.
    ''' </summary>
    Private Function Eventos() As String()
        SyncLock _Eventos
            Return _Eventos.ToArray()
        End SyncLock
    End Function

    ''' <summary>
    ''' Polls every 20 ms until the condition holds or the time runs out, then checks once more; a
    ''' false result fails the Assert.True around it.
    ''' </summary>
    Private Shared Function Esperar(condicion As Func(Of Boolean), Optional segundos As Integer = 10) As Boolean
        Dim limite As Date = Now.AddSeconds(segundos)
        While Not condicion() AndAlso Now < limite
            Threading.Thread.Sleep(20)
        End While
        Return condicion()
    End Function

    ''' <summary>NAME_VVVVVV.zip holding nuevo.txt, with its .sgn; alterada changes the zip after signing.</summary>
    Private Function CrearVersion(carpeta As String, version As String, alterada As Boolean) As String
        Dim contenido As String = Path.Combine(_Temporal, "contenido")
        Directory.CreateDirectory(contenido)
        ' Every version writes its own number into nuevo.txt, so the unpacked file tells which
        ' version was applied.
        File.WriteAllText(Path.Combine(contenido, "nuevo.txt"), version)
        Directory.CreateDirectory(carpeta)
        Dim zip As String = Path.Combine(carpeta, Programa & "_" & version & ".zip")
        Call New FastZip().CreateZip(zip, contenido, False, Nothing)
        ' The signature is made over the intact zip; appending "x" afterwards makes the .sgn stop
        ' matching it.
        File.WriteAllText(Path.ChangeExtension(zip, ".sgn"), New CifradoRSA().SignFile(zip, Privada, True))
        If alterada Then File.AppendAllText(zip, "x")
        Return zip
    End Function

    Private Sub IniciarHilo(version As String, conServidor As Boolean)
        If conServidor Then
            ' The server serves _Temporal and answers every check with mode 0 and hour 03:00,
            ' which shows up as "guardar:0:03:00".
            _Servidor = New ServidorActualizaciones(_Puerto, _Temporal, 0, "03:00")
            _Servidor.Iniciar()
        End If
        Dim url As String = "http://127.0.0.1:" & _Puerto & "/"
        ' The server matches paths by prefix, so "/comprobarv2" (lowercased) is handled as a
        ' check.
        _Hilo = New HiloActualizacion(version, url & "comprobarV2", url & "descargar", 200, _Carpeta, Programa,
                                      "WelmeVo.BridgeUSB.NET.Launcher", 0, 1, url & "confirmar", 1, Publica)
        ' Assigning the WithEvents field _Hilo unhooks the handlers from any earlier thread object
        ' and hooks them to this one.
        _Hilo.Iniciar()
    End Sub

    <Fact>
    Public Sub DescargaOfreceYConfirmaVersionNueva()
        ' The server holds 040006 and the thread runs 040005; since 40006 > 40005 the check
        ' answers version=040006.
        Dim zip As String = CrearVersion(_Temporal, "040006", False)
        IniciarHilo("040005", True)
        Assert.True(Esperar(Function() Eventos().Contains("hay:False")))
        ' The exact order: the mode and hour are saved before the download is offered, and False
        ' means no scheduled hour was found yet.
        Assert.Equal({"guardar:0:03:00", "hay:False"}, Eventos())
        Dim descargado As String = Path.Combine(ProgramData, _Carpeta, Path.GetFileName(zip))
        Assert.Equal(File.ReadAllBytes(zip), File.ReadAllBytes(descargado))
        Assert.True(File.Exists(Path.ChangeExtension(descargado, ".sgn")))

        ' Once the bridge runs 040006 it confirms it to the service.
        _Hilo.Terminar()
        Dim marca As String = Path.Combine(ProgramData, _Carpeta, Programa & ".confirmar")
        Assert.True(File.Exists(marca))
        ' False only skips a second server; the first one is still listening on _Puerto and
        ' receives the confirmation, after which the marker is gone.
        IniciarHilo("040006", False)
        Assert.True(Esperar(Function() Not File.Exists(marca)))
        Assert.DoesNotContain("log", Eventos())
    End Sub

    <Fact>
    Public Sub FirmaQueNoCoincideSeRechazaYRegistra()
        ' A zip whose signature no longer matches must raise a SecurityException through the log
        ' event, produce no offer and not be kept in the download folder.
        Dim zip As String = CrearVersion(_Temporal, "040006", True)
        IniciarHilo("040005", True)
        Assert.True(Esperar(Function() Eventos().Contains("log")))
        _Hilo.Terminar()
        Assert.DoesNotContain("hay:False", Eventos())
        Assert.IsType(Of System.Security.SecurityException)(_Excepciones(0))
        Assert.False(File.Exists(Path.Combine(ProgramData, _Carpeta, Path.GetFileName(zip))))
    End Sub

    <Fact>
    Public Sub ServidorInalcanzableAvisa()
        ' With nothing listening, the check fails with a WebException (or a subclass) and the
        ' thread raises its connection warning.
        IniciarHilo("040005", False)
        Assert.True(Esperar(Function() Eventos().Contains("aviso")))
        Assert.IsAssignableFrom(Of WebException)(_Excepciones(0))
    End Sub

    <Fact>
    Public Sub HoraProgramadaYEncuestaUsuarioOfrecen()
        CrearVersion(_Temporal, "040006", False)
        IniciarHilo("040005", True)
        Assert.True(Esperar(Function() Eventos().Contains("hay:False")))
        ' Near the end of a minute the hour set next could pass before the thread compares it; at
        ' 10:15:58 this waits until 10:16:02 and sets "10:16".
        If Now.Second >= 57 Then Threading.Thread.Sleep(4000)
        _Hilo.SetHoraAplicarActualizacion(Now.ToString("HH:mm"))
        Assert.True(Esperar(Function() Eventos().Contains("hay:True")))
        ' Declined: asked again after MiliSegsReEncuesta, while the hour already fired today stays quiet.
        _Hilo.IniciarCicloEncuestaUsuario()
        Assert.True(Esperar(Function() Eventos().Count(Function(e) e = "hay:True") = 2))
        Threading.Thread.Sleep(500)
        ' The extra 500 ms leaves room for a third offer to appear, so a count still at 2 shows
        ' none came.
        Assert.Equal(2, Eventos().Count(Function(e) e = "hay:True"))
    End Sub

    Private Shared Function Lanzador() As Type
        Return Assembly.Load("WelmeVo.BridgeUSB.NET.Launcher").GetType("WelmeVo.BridgeUSB.NET.Launcher.Main", True)
    End Function

    Private Shared Function Invocar(nombre As String, ParamArray args As Object()) As Object
        Try
            ' Invoke wraps what the method throws in a TargetInvocationException; rethrowing the
            ' inner one lets Assert.Throws see the original type.
            Return Lanzador().GetMethod(nombre, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    <Fact>
    Public Sub ReglasDeVersionDelLanzador()
        Assert.Equal("040005", Invocar("FormatearVersionBridge", "1.4.0.5"))
        Assert.Equal("041203", Invocar("FormatearVersionBridge", "1, 4, 12, 3"))
        Assert.Equal("000000", Invocar("FormatearVersionBridge", "1.4.5"))
        Assert.True(CInt(Invocar("CompararVersion", "040006", "040005")) > 0)
        Assert.Equal(0, Invocar("CompararVersion", "040005", "040005"))
        ' A five-digit version must throw; Assert.Throws(Of Exception) passes only if its type is
        ' exactly Exception.
        Assert.Throws(Of Exception)(Function() Invocar("CompararVersion", "40006", "040005"))
    End Sub

    ''' <summary>A bridge stand-in with FileVersion 1.4.0.5 that writes arrancado.txt where it starts.</summary>
    Private Shared Sub CrearBridge(carpeta As String)
        Dim ab = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(Programa), AssemblyBuilderAccess.Save, carpeta)
        ab.SetCustomAttribute(New CustomAttributeBuilder(GetType(AssemblyFileVersionAttribute).GetConstructor({GetType(String)}), {"1.4.0.5"}))
        ab.DefineVersionInfoResource()
        Dim tb = ab.DefineDynamicModule(Programa, Programa & ".exe").DefineType("Bridge")
        Dim mb = tb.DefineMethod("Main", MethodAttributes.Public Or MethodAttributes.Static)
        Dim il = mb.GetILGenerator()
        ' The emitted Main calls File.WriteAllText("arrancado.txt", ""), a relative path resolved
        ' against the process's current directory.
        il.Emit(OpCodes.Ldstr, "arrancado.txt")
        il.Emit(OpCodes.Ldstr, "")
        il.Emit(OpCodes.Call, GetType(File).GetMethod("WriteAllText", {GetType(String), GetType(String)}))
        il.Emit(OpCodes.Ret)
        tb.CreateType()
        ab.SetEntryPoint(mb)
        ab.Save(Programa & ".exe")
    End Sub

    Private Shared Sub Lanzar(app As String, Optional arranca As Boolean = True)
        ' Removes the marker from an earlier run, so only this run's start can satisfy the final
        ' check; a missing file is not an error.
        File.Delete(Path.Combine(app, "arrancado.txt"))
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(app, "WelmeVo.BridgeUSB.NET.Launcher.exe") & """") With {.UseShellExecute = False}
        ' The child process gets no DISPLAY variable, so it has no X display.
        psi.EnvironmentVariables.Remove("DISPLAY")
        Using p As Process = Process.Start(psi)
            If Not p.WaitForExit(30000) Then p.Kill()
            ' The launcher has 30 s and is killed after that; exit code 0 must coincide with an
            ' expected start.
            Assert.Equal(arranca, p.ExitCode = 0)
        End Using
        ' The bridge may write its marker after the launcher has exited, so this polls for it.
        If arranca Then Assert.True(Esperar(Function() File.Exists(Path.Combine(app, "arrancado.txt"))))
    End Sub

    ''' <summary>NAME_VVVVVV.zip whose nuevo.txt unpacks and whose second entry's data is broken.</summary>
    Private Shared Sub CrearVersionRota(carpeta As String, version As String)
        Dim zip As String = Path.Combine(carpeta, Programa & "_" & version & ".zip")
        Dim inicio As Long
        Using zs As New ZipOutputStream(File.Create(zip))
            zs.PutNextEntry(New ZipEntry("nuevo.txt"))
            zs.Write(System.Text.Encoding.ASCII.GetBytes(version), 0, version.Length)
            zs.PutNextEntry(New ZipEntry("otro.txt"))
            ' The position right after the second entry's header; overwriting the byte there
            ' breaks otro.txt's data while nuevo.txt stays readable.
            inicio = zs.Position
            zs.Write(New Byte(99) {}, 0, 100)
        End Using
        Dim bytes As Byte() = File.ReadAllBytes(zip)
        bytes(CInt(inicio)) = &HFF
        File.WriteAllBytes(zip, bytes)
    End Sub

    <Fact>
    Public Sub LanzadorRestauraRechazaYAplica()
        ' The launcher with its config and libraries, run from a folder of its own.
        Dim origen As String = AppDomain.CurrentDomain.BaseDirectory
        Dim app As String = Path.Combine(_Temporal, "app")
        Directory.CreateDirectory(app)
        For Each f In {"ICSharpCode.*.dll", "System.*.dll", "WelmeVo.BridgeUSB.NET.Launcher.exe*"}.SelectMany(Function(m) Directory.GetFiles(origen, m))
            File.Copy(f, Path.Combine(app, Path.GetFileName(f)), True)
        Next
        ' The cryptography assembly loaded by the tests is copied in under the file name the
        ' launcher expects.
        File.Copy(GetType(CifradoRSA).Assembly.Location, Path.Combine(app, "WelmeVo.Common.Cryptography.dll"), True)
        File.Copy(Publica, Path.Combine(app, "clave.pem"))
        CrearBridge(app)
        Dim config As String = Path.Combine(app, Programa & ".exe.config")
        ' Type 1 requires a signature; the public key is read from clave.pem in the app folder.
        File.WriteAllText(config,
            "<configuration><appSettings><add key=""TipoActualizacion"" value=""1""/><add key=""ArchivoClavePublica"" value=""clave.pem""/></appSettings></configuration>")

        ' A fixed folder under ProgramData, shared by every run below and deleted in Finally even
        ' when an assertion fails.
        Dim descargas As String = Path.Combine(ProgramData, "TransactBridgeActualizaciones")
        Try
            ' A backup is restored; a zip whose signature does not match is left unapplied.
            Directory.CreateDirectory(Path.Combine(descargas, "backup"))
            File.WriteAllText(Path.Combine(descargas, "backup", "restaurado.txt"), "")
            Dim zip As String = CrearVersion(descargas, "040006", True)
            Lanzar(app)
            Assert.True(File.Exists(Path.Combine(app, "restaurado.txt")))
            Assert.False(Directory.Exists(Path.Combine(descargas, "backup")))
            Assert.False(File.Exists(Path.Combine(app, "nuevo.txt")))
            Assert.True(File.Exists(zip))

            ' A signed zip is unpacked and copied, and the zip and its signature are removed.
            CrearVersion(descargas, "040006", False)
            Lanzar(app)
            Assert.Equal("040006", File.ReadAllText(Path.Combine(app, "nuevo.txt")))
            Assert.False(File.Exists(zip))
            Assert.False(File.Exists(Path.ChangeExtension(zip, ".sgn")))
            Assert.False(Directory.Exists(Path.Combine(descargas, "backup")))

            ' A zip not named NAME_VVVVVV.zip is left alone and the bridge starts.
            File.WriteAllText(Path.Combine(descargas, Programa & ".zip"), "")
            ' Default arranca True: the bridge must still start.
            Lanzar(app)

            ' Without the update type in the config the signature is still checked.
            File.WriteAllText(config, "<configuration><appSettings><add key=""ArchivoClavePublica"" value=""clave.pem""/></appSettings></configuration>")
            zip = CrearVersion(descargas, "040007", True)
            Lanzar(app)
            Assert.Equal("040006", File.ReadAllText(Path.Combine(app, "nuevo.txt")))
            Assert.True(File.Exists(zip))

            ' Type 0 takes unsigned zips, but one that fails partway through unpacking installs nothing.
            File.WriteAllText(config, "<configuration><appSettings><add key=""TipoActualizacion"" value=""0""/></appSettings></configuration>")
            ' File.Create truncates the 040007 zip left from the previous step; its old .sgn
            ' stays, and type 0 does not need it.
            CrearVersionRota(descargas, "040007")
            ' The launcher must exit non-zero without starting the bridge, and nuevo.txt still
            ' reads 040006 although its entry unpacks.
            Lanzar(app, False)
            Assert.Equal("040006", File.ReadAllText(Path.Combine(app, "nuevo.txt")))
            ' A zip whose signature does not match is applied under type 0.
            CrearVersion(descargas, "040007", True)
            Lanzar(app)
            Assert.Equal("040007", File.ReadAllText(Path.Combine(app, "nuevo.txt")))
        Finally
            Directory.Delete(descargas, True)
        End Try
    End Sub

End Class
