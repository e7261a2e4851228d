Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Mono.Security.Interface
Imports WelmeVo.Common.TCP.Client
Imports WelmeVo.Common.TCP.FormateadorMensajes
Imports WelmeVo.Common.TCP.Server
Imports Xunit

' TCPServer (001, with 008, 009 and 004) and TCPClient (003) on the loopback.
Public Class TCPTests
    Implements IDisposable

    Private Const SIN_CIFRAR As Integer = 0, TLS As Integer = 3, TLS12 As Integer = 5
    Private Const INICIO_FIN As Integer = 1, INICIO_LARGO As Integer = 2
    Private Const ESPERA_MS As Integer = 10000

    Private _Server As TCPServer
    Private _Client As TCPClient
    Private _IdEnServer As Integer = -1
    Private ReadOnly _EnServer As New BlockingCollection(Of String)
    Private ReadOnly _EnCliente As New BlockingCollection(Of String)
    Private ReadOnly _EstadosCliente As New BlockingCollection(Of String)
    Private ReadOnly _Pfx As String = Path.GetTempFileName()
    Private ReadOnly _Anclas As X509CertificateCollection = MonoTlsSettings.DefaultSettings.TrustAnchors

    ' Builds a server on a free port and a client of the same kind, set up the same way.
    Private Function Construir(Cifrado As Integer, MetaData As Integer) As Integer
        Dim Puerto As Integer = PuertoLibre()
        _Server = New TCPServer(Puerto, Cifrado, MetaData)
        _Client = New TCPClient(Cifrado, MetaData)
        For Each x As Object In New Object() {_Server, _Client}
            If MetaData = INICIO_FIN Then x.SetMetaDataSeparadorInicioYFin(Chr(2), Chr(3)) Else x.SetMetaDataSeparadorInicioYLargo("#", 4)
            If Cifrado <> SIN_CIFRAR Then x.SetCertificadoFromFilePFX(_Pfx)
        Next
        AddHandler _Server.evtLlegoMensajeDeCliente, Sub(Id, Ip, Msg, Cant)
                                                          _IdEnServer = Id
                                                          _EnServer.Add(Msg)
                                                      End Sub
        AddHandler _Client.evtLlegoMensajeDeServidor, Sub(Msg) _EnCliente.Add(Msg)
        AddHandler _Client.evtCambioEstadoConexion_v001, Sub(Ip, Pto, Estado, Descripcion) _EstadosCliente.Add(Estado.ToString() & "|" & Pto & "|" & Descripcion)
        _Server.IniciarServidor()
        Return Puerto
    End Function

    Private Sub Conectar(Puerto As Integer)
        _Client.DireccionIP = "127.0.0.1"
        _Client.Puerto = Puerto
        _Client.Conectar()
        Assert.StartsWith("ConexionEstablecida|" & Puerto, EsperarEstado("ConexionEstablecida"))
    End Sub

    Private Function EsperarEstado(Prefijo As String) As String
        Dim Estado As String = Nothing, Limite As Date = Now.AddMilliseconds(ESPERA_MS)
        While Now < Limite AndAlso _EstadosCliente.TryTake(Estado, ESPERA_MS)
            If Estado.StartsWith(Prefijo) Then Return Estado
        End While
        Return "ninguno"
    End Function

    Private Shared Function Tomar(Cola As BlockingCollection(Of String)) As String
        Dim Msg As String = Nothing
        Return If(Cola.TryTake(Msg, ESPERA_MS), Msg, "nada")
    End Function

    ' Two messages sent back to back may arrive in one read: the framing splits them.
    Private Sub IntercambiarMensajes()
        Assert.True(_Client.EnviarMensajeAlServidor("HOLA"))
        Assert.True(_Client.EnviarMensajeAlServidor("SEGUNDO 2"))
        Assert.Equal("HOLA", Tomar(_EnServer))
        Assert.Equal("SEGUNDO 2", Tomar(_EnServer))
        Assert.True(_Server.EnviarMensajeACliente(_IdEnServer, "RESPUESTA"))
        Assert.Equal("RESPUESTA", Tomar(_EnCliente))
    End Sub

    <Theory>
    <InlineData(INICIO_FIN)>
    <InlineData(INICIO_LARGO)>
    Public Sub IntercambianMensajesEnAmbosSentidos(MetaData As Integer)
        Conectar(Construir(SIN_CIFRAR, MetaData))
        IntercambiarMensajes()
    End Sub

    ' The framing on the wire; a message cut between two reads comes out whole on the second,
    ' also when the first read ends right after the second message's start separator.
    <Theory>
    <InlineData(INICIO_FIN, "{UNO}", 2)>
    <InlineData(INICIO_FIN, "{UNO}", 4)>
    <InlineData(INICIO_LARGO, "#0003UNO", 2)>
    Public Sub FormateadorEnmarcaYUneMensajePartido(MetaData As Integer, Enmarcado As String, Corte As Integer)
        Dim F As absFormateadorMensajes = If(MetaData = INICIO_FIN, New FMSeparaInicYSeparaFin("{", "}"), New FMSeparaInicYLargo("#", 4))
        Assert.Equal(Enmarcado, F.ParsingDatosAEnviar("UNO"))
        Dim Datos As String = F.ParsingDatosAEnviar("UNO") & F.ParsingDatosAEnviar("DOS")
        Assert.Equal({"UNO"}, F.UnParsingDatosRecibidos(Left(Datos, Len(Datos) - Corte)))
        Assert.Equal({"DOS"}, F.UnParsingDatosRecibidos(Right(Datos, Corte)))
    End Sub

    ' Every read ends inside a message and completes the one before it, so no message comes in
    ' more parts than allowed and all of them come out.
    <Theory>
    <InlineData(INICIO_FIN)>
    <InlineData(INICIO_LARGO)>
    Public Sub FormateadorUneMensajesPartidosEnCadaLectura(MetaData As Integer)
        Dim F As absFormateadorMensajes = If(MetaData = INICIO_FIN, New FMSeparaInicYSeparaFin("{", "}"), New FMSeparaInicYLargo("#", 4))
        Dim Mensajes As String() = {"M1", "M2", "M3", "M4", "M5", "M6"}
        Dim Datos As String = String.Concat(Mensajes.Select(AddressOf F.ParsingDatosAEnviar))
        Dim L As Integer = Len(Datos) \ Mensajes.Length
        Dim Recibidos As New List(Of String)(F.UnParsingDatosRecibidos(Left(Datos, L \ 2)))
        For Desde As Integer = L \ 2 + 1 To Len(Datos) Step L
            Recibidos.AddRange(F.UnParsingDatosRecibidos(Mid(Datos, Desde, L)))
        Next
        Assert.Equal(Mensajes, Recibidos)
    End Sub

    <Fact>
    Public Sub ServidorListaYCierraCliente()
        Conectar(Construir(SIN_CIFRAR, INICIO_FIN))
        _Client.EnviarMensajeAlServidor("X")
        Tomar(_EnServer)
        Dim Lista = _Server.ListaClientesConectados()
        Assert.Single(Lista)
        Assert.True(Lista(0).Conectado)
        Assert.Equal("127.0.0.1", Lista(0).DireccionIP)
        Assert.True(_Server.EstaConectadoCliente(Lista(0).IdConexion))

        _Server.CerrarleConexionACliente(Lista(0).IdConexion)
        Assert.StartsWith("ConexionCerrada", EsperarEstado("ConexionCerrada"))
        Assert.False(_Server.ListaClientesConectados()(0).Conectado)
        Assert.False(_Server.EstaConectadoCliente(Lista(0).IdConexion))
    End Sub

    ' A connection the server cannot serve (no framing set) is closed, not left open.
    <Fact>
    Public Sub ServidorSinFormateadorCierraLaConexion()
        Dim Puerto As Integer = PuertoLibre()
        _Server = New TCPServer(Puerto, SIN_CIFRAR, INICIO_FIN)
        _Server.IniciarServidor()
        Using Cliente As New Sockets.TcpClient("127.0.0.1", Puerto)
            Cliente.ReceiveTimeout = ESPERA_MS
            Assert.Equal(0, Cliente.GetStream().Read(New Byte(0) {}, 0, 1))
        End Using
    End Sub

    ' A start on a port in use fails; once the port is free, the next start listens.
    <Fact>
    Public Sub ServidorIniciaAlLiberarseElPuerto()
        Dim Puerto As Integer = Construir(SIN_CIFRAR, INICIO_FIN)
        _Server.DetenerServidor()
        Dim Ocupante As New Sockets.TcpListener(IPAddress.Any, Puerto)
        Ocupante.Start()
        _Server.IniciarServidor()
        Ocupante.Stop()
        _Server.IniciarServidor()
        Conectar(Puerto)
        IntercambiarMensajes()
    End Sub

    ' A server whose accept queue is full keeps the client's connect pending. Conectar again
    ' meanwhile leaves it to the running connect; after Desconectar the late socket is closed.
    <Fact>
    Public Sub ClienteDetenidoMientrasConecta()
        Construir(SIN_CIFRAR, INICIO_FIN)
        Dim Lento As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Lento.Start(1)
        Dim Puerto As Integer = CType(Lento.LocalEndpoint, IPEndPoint).Port
        Dim Cola = {New Sockets.TcpClient, New Sockets.TcpClient}
        Threading.Tasks.Task.WaitAll(Cola.Select(Function(c) c.ConnectAsync("127.0.0.1", Puerto)).ToArray(), ESPERA_MS)
        _Client.DireccionIP = "127.0.0.1"
        _Client.Puerto = Puerto
        _Client.Conectar()
        Assert.StartsWith("IniciandoConexion", EsperarEstado("Iniciando"))
        _Client.Desconectar()
        _Client.Conectar()
        _Client.Desconectar()
        Lento.AcceptTcpClient()
        Lento.AcceptTcpClient()
        Assert.StartsWith("ConexionCerrada", EsperarEstado("Conexion"))
        Assert.Equal(ITransActTCPClient.EstadoClienteConectado.ConexionCerrada, _Client.EstadoConexion)
        Lento.Stop()
    End Sub

    ' The client tries the primary twice, 3 seconds apart, then goes to DireccionIP2/Puerto2.
    <Fact>
    Public Sub ClientePasaAlServidorDeContingencia()
        Dim Puerto As Integer = Construir(SIN_CIFRAR, INICIO_FIN)
        _Client.DireccionIP = "127.0.0.1"
        _Client.Puerto = PuertoLibre()
        _Client.DireccionIP2 = "127.0.0.1"
        _Client.Puerto2 = Puerto
        _Client.Conectar()
        Assert.Equal("ConexionEstablecida|" & Puerto & "|CONTINGENCIA", EsperarEstado("ConexionEstablecida"))
        Assert.Equal(Puerto, _Client.ConexionPuerto)
        IntercambiarMensajes()
    End Sub

    ' A self-signed certificate made here with Mono.Security (Mono lacks CertificateRequest),
    ' issued to the host name the client authenticates and saved as a PFX without password.
    ' Mono loads no private key from such a PFX when a key number starts with a zero byte (about
    ' one key in forty), so that key is made again.
    Private Function CrearCertificado() As Byte()
        Dim Der As Byte(), Pfx As Mono.Security.X509.PKCS12
        Do
            Dim Rsa As New RSACryptoServiceProvider(2048)
            Dim Cert As New Mono.Security.X509.X509CertificateBuilder(3) With {
                .SerialNumber = {1, 2, 3}, .IssuerName = "CN=Autoridad Certificadora Interna", .SubjectName = "CN=Autoridad Certificadora Interna",
                .NotBefore = Now.AddDays(-1), .NotAfter = Now.AddDays(1), .SubjectPublicKey = Rsa, .Hash = "SHA256"}
            Der = Cert.Sign(Rsa)
            Pfx = New Mono.Security.X509.PKCS12() With {.Password = ""}
            Pfx.AddCertificate(New Mono.Security.X509.X509Certificate(Der))
            Pfx.AddPkcs8ShroudedKeyBag(Rsa)
        Loop Until New X509Certificate2(Pfx.GetBytes()).HasPrivateKey
        File.WriteAllBytes(_Pfx, Pfx.GetBytes())
        Return Der
    End Function

    ' TLS 1.0 (type 3) and TLS 1.2 (type 5); the server asks the client for the same certificate,
    ' which both ends trust as a root: under Mono through its TLS settings' TrustAnchors (its
    ' servers read no certificate store), on Windows through the Trusted Root store.
    <Theory>
    <InlineData(TLS)>
    <InlineData(TLS12)>
    Public Sub IntercambioTLS(Tipo As Integer)
        MonoTlsSettings.DefaultSettings.TrustAnchors = New X509CertificateCollection From {New X509Certificate(CrearCertificado())}
        Conectar(Construir(Tipo, INICIO_FIN))
        IntercambiarMensajes()
    End Sub

    ' A server certificate that is not trusted is refused: the client reports the connection closed.
    <Fact>
    Public Sub TLSRechazaCertificadoNoConfiable()
        CrearCertificado()
        Dim Puerto As Integer = Construir(TLS12, INICIO_FIN)
        _Client.DireccionIP = "127.0.0.1"
        _Client.Puerto = Puerto
        _Client.Conectar()
        Assert.StartsWith("ConexionCerrada", EsperarEstado("Conexion"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _Client IsNot Nothing Then _Client.Desconectar()
        If _Server IsNot Nothing Then _Server.DetenerServidor()
        File.Delete(_Pfx)
        MonoTlsSettings.DefaultSettings.TrustAnchors = _Anclas
    End Sub

End Class
