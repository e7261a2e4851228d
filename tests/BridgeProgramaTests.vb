Imports System.Configuration.Install
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports WelmeVo.BridgeUSB.NET
Imports WelmeVo.BridgeUSB.NET.BridgeUSB
Imports WelmeVo.BridgeUSB.NET.Impresion
Imports WelmeVo.BridgeUSB.NET.Interface.IBridgeUSB
Imports WelmeVo.BridgeUSB.NET.Interface.IImpresion
Imports Xunit

''' <summary>
''' Calls Configuracion inside an application domain whose entry assembly is a copy of the bridge
''' program (Configuracion reads the entry assembly's .config): the copy runs its Main with
''' /servicio, which under plain mono returns at once from ServiceBase.Run.
''' </summary>
Public Class ProgramaEnDominio
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Looks up a static method of Configuracion by name, public or not, and invokes it in this
    ''' domain. Because the class is a MarshalByRefObject, the test domain calls it through a proxy,
    ''' so arguments and results cross the domain boundary: Boolean, String and List values come
    ''' back as copies. A name with overloads makes GetMethod throw an AmbiguousMatchException.
    ''' </summary>
    Public Function Llamar(Metodo As String, ParamArray Args As Object()) As Object
        Return GetType(Configuracion).GetMethod(Metodo, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(Nothing, Args)
    End Function
End Class

Public Class BridgeProgramaTests

    ''' <summary>
    ''' Gives each test its own copy of the assembly that defines Configuracion, in a folder under
    ''' the temp path named by a GUID in "N" format (32 hex digits, no hyphens). The .config beside
    ''' that copy can then be written and reread without touching other tests. The caller deletes
    ''' the folder.
    ''' </summary>
    Private Shared Function CopiarPrograma() As String
        Dim Carpeta As String = Path.Combine(Path.GetTempPath(), "bridge-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Carpeta)
        Dim Exe As String = Path.Combine(Carpeta, "WelmeVoBridgeUSBNET.exe")
        File.Copy(GetType(Configuracion).Assembly.Location, Exe)
        Return Exe
    End Function

    ''' <summary>
    ''' Claves alternates key and value, so ("A", "1", "B", "2") writes two add elements. An odd
    ''' count makes Claves(i + 1) run past the end. With no keys it writes an empty appSettings
    ''' section, which the default-values test relies on.
    ''' </summary>
    Private Shared Sub EscribirConfig(Exe As String, ParamArray Claves As String())
        Dim Xml As New Text.StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings>")
        For i As Integer = 0 To Claves.Length - 1 Step 2
            Xml.AppendFormat("<add key=""{0}"" value=""{1}"" />", Claves(i), Claves(i + 1))
        Next
        File.WriteAllText(Exe & ".config", Xml.Append("</appSettings></configuration>").ToString())
    End Sub

    ''' <summary>
    ''' Reloads the file from disk on every call, so it sees what Configuracion saved, not a cached
    ''' copy. It returns Nothing when the key is absent.
    ''' </summary>
    Private Shared Function Valor(Exe As String, Clave As String) As String
        Dim Doc As XDocument = XDocument.Load(Exe & ".config")
        Return Doc.Descendants("add").Where(Function(e) e.@key = Clave).Select(Function(e) e.@value).FirstOrDefault()
    End Function

    ''' <summary>
    ''' The new domain keeps the test's base directory, so the test assembly and its references
    ''' still resolve there, but it reads the copy's .config. ExecuteAssembly must run before any
    ''' Llamar, because it is what makes the copy the entry assembly whose settings Configuracion
    ''' uses. CreateInstanceAndUnwrap then returns a proxy to a ProgramaEnDominio living in that
    ''' domain.
    ''' </summary>
    Private Shared Function AbrirPrograma(Exe As String) As ProgramaEnDominio
        Dim Setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = Exe & ".config"}
        Dim Dominio As AppDomain = AppDomain.CreateDomain("bridge", Nothing, Setup)
        Dominio.ExecuteAssembly(Exe, New String() {"/servicio"})
        Return CType(Dominio.CreateInstanceAndUnwrap(GetType(ProgramaEnDominio).Assembly.FullName, GetType(ProgramaEnDominio).FullName), ProgramaEnDominio)
    End Function

    <Fact>
    Public Sub CanalBridgeUSB_SirveListaDePOSYVersion()
        ' Ports are set on both the bridge and the remoting channel, and the instance is
        ' registered, before the channel starts. The bridge is started last.
        Dim Bridge As New BridgeUSBImp()
        Bridge.SetearConfiguracion(0, 5, 5, New List(Of Short), New List(Of String), "", 0, 1, 0, "", True, False, "040506", False, False, True)
        Dim Puerto As Integer = PuertoLibre()
        Dim Cnx As CnxRemotingBridgeUSB = CnxRemotingBridgeUSB.GetInstance()
        Bridge.PuertoBridge = Puerto
        Cnx.SetPuerto(Puerto)
        Cnx.SetBridgeUSBInstance(Bridge)
        Cnx.Iniciar()
        Bridge.Iniciar()
        Try
            ' Activator.GetObject returns a remoting proxy for the URL. Reading PuertoBridge
            ' through it shows that the object served is this Bridge.
            Dim Cliente = CType(Activator.GetObject(GetType(IBridgeUSB), "tcp://127.0.0.1:" & Puerto & "/BridgeUSB"), IBridgeUSB)
            Assert.Equal(Puerto, Cliente.PuertoBridge)
            Dim Tabla As DataTable = Cliente.ListaDePOSConectados()
            Assert.Equal(0, Tabla.Rows.Count)
            Assert.True(Tabla.Columns.Contains("NroSerie"))
            ' The body "BVERQC<FS>" is 6 + 4 = 10 characters, which matches the trailing 00010.
            ' Empty EmpCod and TermCod are enough for this command.
            Dim Respuesta As String = Cliente.EnviarDatosAlPOS("", "", "<INICMD>BVERQC<FS><FINCMD><LRC>00010", 5)
            ' The configured version "040506" comes back in two-digit groups joined by dots.
            Assert.Contains("BVERSP<CAMPO>BRIDGEVERSION<VALOR>04.05.06<FS>", Respuesta)
        Finally
            ' Stops in the reverse order of starting, and always runs, so the singleton channel is
            ' free for later tests.
            Bridge.Detener()
            Cnx.Detener()
        End Try
    End Sub

    ''' <summary>
    ''' Bridge.ConstruirCnxImpresion catches the SocketException of a busy port, calls Detener and
    ''' retries Iniciar on another port, where the bridge's own ImpresionImp must be served.
    ''' </summary>
    <Fact>
    Public Sub CanalImpresion_PuertoOcupadoDaSocketExceptionYElReintentoSirveLaInstancia()
        ' Port 0 lets the system choose a port. The listener keeps holding it, so the channel's
        ' Iniciar on that port has to fail.
        Dim Ocupado As New TcpListener(IPAddress.Loopback, 0)
        Ocupado.Start()
        Dim Impresion As New ImpresionImp()
        Dim Cnx As CnxRemotingImpresion = CnxRemotingImpresion.GetInstance()
        Cnx.SetImpresionBridgeInstance(Impresion)
        Try
            Cnx.SetPuerto(CType(Ocupado.LocalEndpoint, IPEndPoint).Port)
            Assert.Throws(Of SocketException)(Sub() Cnx.Iniciar())
            ' The failed channel is stopped before the same singleton is started again on a new
            ' port.
            Cnx.Detener()

            Dim Puerto As Integer = PuertoLibre()
            ' Giving the instance a distinct port lets the client's read of PuertoImpresion
            ' identify that it is this ImpresionImp being served.
            Impresion.PuertoImpresion = Puerto
            Cnx.SetPuerto(Puerto)
            Cnx.Iniciar()
            Dim Cliente = CType(Activator.GetObject(GetType(IImpresion), "tcp://127.0.0.1:" & Puerto & "/Impresion"), IImpresion)
            Assert.Equal(Puerto, Cliente.PuertoImpresion)
        Finally
            Cnx.Detener()
            Ocupado.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Configuracion_ReglasSobreElArchivo()
        Dim Exe As String = CopiarPrograma()
        ' Several values are deliberately awkward: a capitalised "True", an all-caps "TRUE", a
        ' padded " true ", list entries that are blank or non-numeric, and a SoloTexto key that is
        ' only a space.
        EscribirConfig(Exe, "ModoInactivo", "True", "ModoRecuperacionAnteErrores", "TRUE", "BridgeImpresion", " true ",
                       "ListaPuertosPOSParaBroadcast", "9001; abc;;9002", "ListaNombresDispositivos", "A; B ;;",
                       "MargenIzquierdoImpresora", "3", "MargenIzquierdoImpresoraSoloTexto", " ",
                       "ComandoDeCorteImpresora", "1D56", "ComandoDeCorteImpresoraSoloTexto", " 1B69 ")
        Dim Programa As ProgramaEnDominio = AbrirPrograma(Exe)

        ' ModoInactivo and ModoRecuperacionAnteErrores take only lower-case "true"; BridgeImpresion any case.
        Assert.False(CBool(Programa.Llamar("ObtenerModoInactivo")))
        Assert.False(CBool(Programa.Llamar("ObtenerModoRecuperacionAnteErrores")))
        ' " true " counts as true, so BridgeImpresion also trims surrounding spaces.
        Assert.True(CBool(Programa.Llamar("ObtenerBridgeImpresion")))
        ' Saving writes the lower-case form "true", which the stricter reader then accepts.
        Programa.Llamar("GuardarModoInactivo", True, "")
        Assert.Equal("true", Valor(Exe, "ModoInactivo"))
        Assert.True(CBool(Programa.Llamar("ObtenerModoInactivo")))

        ' "9001; abc;;9002" gives {9001, 9002}: the non-numeric entry and the empty entry are
        ' dropped.
        Assert.Equal(New Short() {9001, 9002}, CType(Programa.Llamar("ObtenerListaPuertosPOSParaBroadcast"), List(Of Short)))
        ' "A; B ;;" gives {"A", "B"}: names are trimmed and empty entries are dropped.
        Assert.Equal(New String() {"A", "B"}, CType(Programa.Llamar("ObtenerListaNombresDispositivo"), List(Of String)))
        Programa.Llamar("GuardarListaPuertosPOSParaBroadcast", New List(Of Short) From {5, 7}, "")
        ' The saved list is joined with ";" and has no trailing separator.
        Assert.Equal("5;7", Valor(Exe, "ListaPuertosPOSParaBroadcast"))

        ' The SoloTexto key wins when it is not blank.
        Assert.Equal(3, CInt(Programa.Llamar("ObtenerMargenIzquierdoImpresora")))
        ' The SoloTexto cut command " 1B69 " is not blank, so it wins over "1D56" and comes back
        ' trimmed.
        Assert.Equal("1B69", CStr(Programa.Llamar("ObtenerComandoDeCorteImpresora")))
        ' Cleanup runs only when every assertion passes.
        Directory.Delete(Path.GetDirectoryName(Exe), True)
    End Sub

    <Fact>
    Public Sub Configuracion_GuardaLosValoresPorDefectoEnLaPrimeraLectura()
        Dim Exe As String = CopiarPrograma()
        ' The appSettings section is empty, so every read below takes its default.
        EscribirConfig(Exe)
        Dim Programa As ProgramaEnDominio = AbrirPrograma(Exe)

        Assert.Equal(1, CInt(Programa.Llamar("ObtenerModoAplicarActualizacion")))
        Assert.Equal(2988, CInt(Programa.Llamar("ObtenerPuertoApiJava")))
        Assert.False(CBool(Programa.Llamar("ObtenerUsaApiJava")))
        Assert.True(CBool(Programa.Llamar("ObtenerModoRecuperacionAnteErrores")))
        ' Reading a missing key also writes its default back, as these file checks show.
        Assert.Equal("1", Valor(Exe, "ModoAplicarActualizacion"))
        Assert.Equal("2988", Valor(Exe, "PuertoApiJava"))
        ' UsaApiJava is stored as "False", capitalised, while ModoRecuperacionAnteErrores is
        ' stored as lower-case "true".
        Assert.Equal("False", Valor(Exe, "UsaApiJava"))
        Assert.Equal("true", Valor(Exe, "ModoRecuperacionAnteErrores"))
        ' A missing update type reads as signed updates (1).
        Assert.Equal(1, CInt(Programa.Llamar("ObtenerTipoActualizacion")))
        ' Empty keys with no default read as empty or zero.
        Assert.Equal(0, CInt(Programa.Llamar("ObtenerMargenIzquierdoImpresora")))
        Assert.Equal("", CStr(Programa.Llamar("ObtenerComandoDeCorteImpresora")))
        ' A missing bridge port reads as 0.
        Assert.Equal(0, CInt(Programa.Llamar("ObtenerPuertoBridgeUSB")))
        Directory.Delete(Path.GetDirectoryName(Exe), True)
    End Sub

    ''' <summary>
    ''' Commit with the parameters Windows' installutil hands it. Under Mono, Commit ends in a
    ''' message box (no Run key in Mono's registry, no GetAccessControl) after it has written the
    ''' settings: without a display that box throws at once, so DISPLAY is cleared, and Commit runs
    ''' on its own thread for a bounded time.
    ''' </summary>
    <Fact>
    Public Sub Instalador_CommitEscribePuertosActualizacionYModoInactivo()
        Dim Exe As String = CopiarPrograma()
        ' The seeded values differ from the installer parameters below, so each assertion shows
        ' that Commit overwrote the old value.
        EscribirConfig(Exe, "PuertoBridgeUSB", "2986", "PuertoImpresion", "2987", "TipoActualizacion", "0", "ModoInactivo", "false")
        Dim Firewall As String = Path.Combine(Path.GetDirectoryName(Exe), "firewall.txt")
        ' NETFW_PUERTOS_ABIERTOS points into the test's folder. The assertions then read that file
        ' and expect one "port;6;name" entry per opened port.
        Environment.SetEnvironmentVariable("NETFW_PUERTOS_ABIERTOS", Firewall)
        Environment.SetEnvironmentVariable("DISPLAY", Nothing)
        Dim Instalador As New InstalacionPersonalizada()
        ' A fresh InstallContext has an empty Parameters collection, so it is filled by hand in
        ' the pairs given below.
        Instalador.Context = New InstallContext()
        Dim Parametros() As String = {"AssemblyPath", Exe, "PuertoBridge", "3986", "PuertoImpresion", "3987",
                                      "ActualizarManual", "1", "InstalarInactivo", "1", "InstalaDriverVerifone", "0"}
        For i As Integer = 0 To Parametros.Length - 1 Step 2
            Instalador.Context.Parameters(Parametros(i)) = Parametros(i + 1)
        Next
        ' Exceptions from Commit are swallowed, because only the settings it wrote matter here.
        Dim Hilo As New Threading.Thread(Sub()
                                             Try
                                                 Instalador.Commit(New Hashtable())
                                             Catch
                                             End Try
                                         End Sub)
        ' Running as a background thread keeps a hung Commit from holding the process open. Join
        ' waits at most 10 seconds, and the assertions run either way.
        Hilo.IsBackground = True
        Hilo.Start()
        Hilo.Join(10000)

        Assert.Equal("3986", Valor(Exe, "PuertoBridgeUSB"))
        Assert.Equal("3987", Valor(Exe, "PuertoImpresion"))
        ' ActualizarManual "1" is stored as TipoActualizacion "1", and InstalarInactivo "1" is
        ' stored as ModoInactivo "true".
        Assert.Equal("1", Valor(Exe, "TipoActualizacion"))
        Assert.Equal("true", Valor(Exe, "ModoInactivo"))
        Dim Abiertos As String = File.ReadAllText(Firewall)
        Assert.Contains("3986;6;WelmeVoBridgeUSBNET - Bridge USB", Abiertos)
        Assert.Contains("3987;6;WelmeVoBridgeUSBNET - Impresion", Abiertos)
        Directory.Delete(Path.GetDirectoryName(Exe), True)
    End Sub

End Class
