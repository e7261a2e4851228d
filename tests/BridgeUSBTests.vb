Imports System.Net
Imports System.Net.Sockets
Imports WelmeVo.BridgeUSB.NET.BridgeUSB
Imports WelmeVo.Stubs
Imports Xunit

' Part 002: terminal search, BridgeUSBImp's special commands, the bridge-proxy link and the
' switch link, on loopback against the stand-ins in stubs/.
Public Class BridgeUSBTests

    ''' <summary>
    ''' The body "BVERQC" is 6 characters and carries no &lt;FS&gt;, which matches 00006.
    ''' </summary>
    Private Const BVERQC As String = "<INICMD>BVERQC<FINCMD><LRC>00006"

    Private Shared Function NuevoPOS(ByVal Emp As String, ByVal Trm As String, Optional ByVal Puerto As Integer = 9) As POS
        ' The port defaults to 9. EmpCod and TermCod are set after construction, through the
        ' initializer.
        Return New POS(Puerto, 0, 10, 10, "", 0, 1, 0, "", True, False, "010203") With {.EmpCod = Emp, .TermCod = Trm}
    End Function

    ''' <summary>
    ''' The terminals go into the POSController singleton's ListarPOS after Iniciar. That list is
    ''' shared, so every bridge built in a test adds to the same list.
    ''' </summary>
    Private Shared Function NuevoBridge(ByVal Version As String, ByVal Inactivo As Boolean, ParamArray Terminales() As POS) As BridgeUSBImp
        Dim Bridge As New BridgeUSBImp
        Bridge.SetearConfiguracion(0, 5, 5, Nothing, Nothing, "", 0, 1, 0, "", True, False, Version, False, Inactivo, False)
        Bridge.Iniciar()
        POSController.GetInstance.ListarPOS.AddRange(Terminales)
        Return Bridge
    End Function

    <Fact>
    Public Sub BusquedaDeTerminal()
        Dim a = NuevoPOS("10", "20"), b = NuevoPOS("10", "21"), c = NuevoPOS("-1", "3")
        NuevoBridge("010203", False, a)
        Dim Ctrl = POSController.GetInstance
        ' With a single terminal whose EmpCod is "10", an empty TermCod matches it on EmpCod
        ' alone.
        Assert.Same(a, Ctrl.ObtenerPOS("10", ""))
        Ctrl.ListarPOS.AddRange({b, c})
        Assert.Same(b, Ctrl.ObtenerPOS("10", "21"))
        ' A terminal with EmpCod "-1" matches any TermCod, and it also catches the unknown EmpCod
        ' "99".
        Assert.Same(c, Ctrl.ObtenerPOS("-1", "7"))
        Assert.Same(c, Ctrl.ObtenerPOS("99", "1"))
        Ctrl.ListarPOS.Remove(c)
        ' Now a and b both have EmpCod "10", so an empty TermCod no longer picks either one and
        ' the lookup throws.
        Assert.Equal("POS con EmpCod: 10 no encontrado!", Assert.ThrowsAny(Of Exception)(Function() Ctrl.ObtenerPOS("10", "")).Message)
        Assert.Contains("y TermCod: 1 no encontrado", Assert.ThrowsAny(Of Exception)(Function() Ctrl.ObtenerPOS("99", "1")).Message)
    End Sub

    <Fact>
    Public Sub NegociaUnTerminalALaVez()
        ' No port COM901/COM902 here: each Conectar fails and the handshake retries for 40 s.
        Dim Intentos(1) As Integer
        Dim a = NuevoPOS("1", "1", 901), b = NuevoPOS("1", "2", 902)
        ' The events are raised on another thread, so the counts use Interlocked.
        AddHandler a.ReiniciarBrigeComPOSController, Sub() Threading.Interlocked.Increment(Intentos(0))
        AddHandler b.ReiniciarBrigeComPOSController, Sub() Threading.Interlocked.Increment(Intentos(1))
        POSHandShake.GetInstance.Iniciar()
        POSHandShake.GetInstance.AgregarPOSAColaDeNegociacion(a)
        POSHandShake.GetInstance.AgregarPOSAColaDeNegociacion(b)
        Dim Limite As Date = Now.AddSeconds(5)
        ' Waits up to 5 seconds for the first terminal's event, then 1.5 seconds more. During all
        ' that time b must not be tried while a is still being negotiated.
        While Intentos(0) = 0 AndAlso Now < Limite
            Threading.Thread.Sleep(20)
        End While
        Threading.Thread.Sleep(1500)
        POSHandShake.GetInstance.Detener()
        Assert.True(Intentos(0) > 0)
        Assert.Equal(0, Intentos(1))
    End Sub

    <Fact>
    Public Sub RecepcionConPuertoCerradoNoLanza()
        ' Calls the private handler directly with a SerialPort that was never opened. The test
        ' passes as long as Invoke raises nothing.
        Dim Recibir = GetType(ComPOSController).GetMethod("RecibirDatos", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Using Puerto As New IO.Ports.SerialPort("COM7")
            Recibir.Invoke(ComPOSController.GetInstance, New Object() {Puerto, EventArgs.Empty})
        End Using
    End Sub

    <Fact>
    Public Sub ComandosEspecialesDelBridge()
        Dim Activado As Integer = 0
        Dim Manejador As POSController.BridgeActivadoEventHandler = Sub() Activado += 1
        ' POSController is a singleton, so the handler is removed in Finally to keep it from
        ' counting events in other tests.
        AddHandler POSController.GetInstance.BridgeActivado, Manejador
        Try
            Dim Bridge = NuevoBridge("01020304", True)
            Dim h As New HelperMensajeria
            Dim Version = h.ObtenerCamposMensaje(Bridge.EnviarDatosAlPOS("", "", BVERQC, 5))
            Assert.Equal("01.02.03.04", h.ObtenerValorCampo(Version, "BRIDGEVERSION"))

            ' While the bridge is inactive, a command for a terminal is refused without raising
            ' BridgeActivado. The version request above is still answered.
            Assert.Equal("BRIDGE INACTIVO", Assert.ThrowsAny(Of Exception)(Function() Bridge.EnviarDatosAlPOS("1", "2", "<INICMD>TRXRQC<FINCMD><LRC>00006", 5)).Message)
            Assert.Equal(0, Activado)
            ' BRGRQC activates the bridge: RESPCOD is "00" and the event fires once. A second
            ' BRGRQC is refused.
            Dim Resp As String = Bridge.EnviarDatosAlPOS("", "", "<INICMD>BRGRQC<FINCMD><LRC>00006", 5)
            Assert.Equal("00", h.ObtenerValorCampo(h.ObtenerCamposMensaje(Resp), "RESPCOD"))
            Assert.Equal(1, Activado)
            Assert.Equal("BRIDGE YA SE ENCUENTRA ACTIVADO", Assert.ThrowsAny(Of Exception)(Function() Bridge.EnviarDatosAlPOS("", "", "<INICMD>BRGRQC<FINCMD><LRC>00006", 5)).Message)
            ' Once active, the same command goes on to the terminal lookup and fails there,
            ' because no terminal 1/2 exists.
            Assert.Contains("no encontrado", Assert.ThrowsAny(Of Exception)(Function() Bridge.EnviarDatosAlPOS("1", "2", "<INICMD>TRXRQC<FINCMD><LRC>00006", 5)).Message)

            ' After a second bridge is configured with version "0102" and started, the first
            ' bridge's version request throws.
            NuevoBridge("0102", False)
            Assert.ThrowsAny(Of Exception)(Function() Bridge.EnviarDatosAlPOS("", "", BVERQC, 5))
        Finally
            RemoveHandler POSController.GetInstance.BridgeActivado, Manejador
        End Try
    End Sub

    <Fact>
    Public Sub ProxyRecibeTerminalesYRespuestaDelBridge()
        Dim Bridge = NuevoBridge("010203", False, NuevoPOS("5", "6"))
        Dim Estados As New List(Of String)
        ' Each state is recorded as "Estado Ip:Port", which is the form the assertions compare
        ' against.
        AddHandler Bridge.ProxyEstadoConexion, Sub(Estado, Ip, P) Estados.Add(Estado & " " & Ip & ":" & P)
        Dim Proxy As New ProxyBridge(0)
        Dim Puerto As Integer = Proxy.Puerto
        Try
            Bridge.IniciarCnxConProxy("127.0.0.1", Puerto)
            ' The reply relayed through the link must equal what the bridge answers locally for
            ' the same frame. The reported state must list the one terminal 5/6.
            Dim Respuesta = Proxy.Consultar("1", "2", BVERQC, 10000)
            Assert.False(Respuesta.EsException)
            Assert.Equal(Bridge.EnviarDatosAlPOS("", "", BVERQC, 5), Respuesta.Mensaje)
            Assert.Equal("5/6", Proxy.UltimoEstado.ListaPOS.Single.EmpCod & "/" & Proxy.UltimoEstado.ListaPOS.Single.TermCod)
            Assert.Contains("CONECTADO 127.0.0.1:" & Puerto, Estados)
            ' The stand-in hangs up after its reply; asking for the state reports the link down.
            Dim Limite As Date = Now.AddSeconds(5)
            ' Waits up to 5 seconds for the last recorded state to be DESCONECTADO.
            While Estados.Last <> "DESCONECTADO 127.0.0.1:" & Puerto AndAlso Now < Limite
                Threading.Thread.Sleep(20)
            End While
            Dim Antes As Integer = Estados.Count
            ' ActualizarEstadoProxy adds exactly one more entry, and that entry also reports the
            ' link as down.
            Bridge.ActualizarEstadoProxy()
            Assert.Equal(Antes + 1, Estados.Count)
            Assert.Equal("DESCONECTADO 127.0.0.1:" & Puerto, Estados.Last)
        Finally
            Bridge.Detener()
        End Try
    End Sub

    <Fact>
    Public Sub SwitchRespondeConFailoverYHttp()
        Dim Switch2 As New ServidorSwitch(0, False)
        ' The first address uses PuertoLibre() and only the second has a server, so the reply
        ' comes from Switch2 and IPEnUso becomes "2".
        Dim Cnx As New CnxTCPSwitch("127.0.0.1", PuertoLibre(), "127.0.0.1", Switch2.Puerto, 1, 0, 10, 15, False, False)
        Assert.Equal(Switch2.Responder("HOLA"), Cnx.EnviarDatosAlSwitch("HOLA"))
        Assert.Equal("2", Cnx.IPEnUso)
        Assert.Equal(Switch2.Responder("OTRO"), Cnx.EnviarDatosAlSwitch("OTRO"))

        Dim Http As New ServidorSwitch(0, True)
        ' The server created with True answers with an HTTP status line, and the reply body comes
        ' at the end of the response.
        Dim Resp As String = New CnxTCPSwitch("127.0.0.1", Http.Puerto, "", 0, 1, 0, 5, 5, True, False).EnviarDatosAlSwitch("GET / HTTP/1.0" & vbCrLf & vbCrLf)
        Assert.StartsWith("HTTP/1.1 200 OK", Resp)
        Assert.EndsWith(Http.Responder("GET / HTTP/1.0" & vbCrLf & vbCrLf), Resp)
        Switch2.Detener()
        Http.Detener()
    End Sub

    <Fact>
    Public Sub SwitchSinRespuestaAgotaTimeout()
        ' The listener accepts connections but never reads or answers, so the send can only end by
        ' timing out. The message names the address and port.
        Dim Mudo As New TcpListener(IPAddress.Loopback, 0)
        Mudo.Start()
        Dim Puerto As Integer = CType(Mudo.LocalEndpoint, IPEndPoint).Port
        Try
            Dim Cnx As New CnxTCPSwitch("127.0.0.1", Puerto, "", 0, 1, 0, 5, 1, False, False)
            Assert.Equal("TIMEOUT DE RESPUESTA DE 127.0.0.1:" & Puerto & " AGOTADO!", Assert.ThrowsAny(Of Exception)(Function() Cnx.EnviarDatosAlSwitch("HOLA")).Message)
        Finally
            Mudo.Stop()
        End Try
    End Sub
End Class
