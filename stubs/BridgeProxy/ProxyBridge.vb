' STAND-IN for the bridge proxy that the bridge's CnxTCPProxy connects to (the server that lets
' point-of-sale software reach this bridge's terminals from elsewhere). It listens on 127.0.0.1,
' waits for the bridge, asks for its terminal list (an empty DTOProxyActualizacionEstadoBridge),
' sends one DTOProxyMensaje request for EmpCod/TermCod, and prints what comes back. Messages are
' XML framed between Chr(2) and Chr(3).
' Usage: BridgeProxy.exe PORT EMPCOD TERMCOD [MESSAGE]   (MESSAGE defaults to the BVERQC command)
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports WelmeVo.BridgeUSB.NET.Interface.IBridgeUSB

Public Class ProxyBridge
    Private ReadOnly _Listener As TcpListener
    Private _Pendiente As String = ""

    Public Property UltimoEstado As DTOProxyActualizacionEstadoBridge

    Public Sub New(ByVal Puerto As Integer)
        _Listener = New TcpListener(IPAddress.Loopback, Puerto)
        _Listener.Start()
    End Sub

    Public ReadOnly Property Puerto As Integer
        Get
            Return CType(_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Waits for the bridge, asks for its terminals, then sends the request and returns the reply.
    ''' </summary>
    Public Function Consultar(ByVal EmpCod As String, ByVal TermCod As String, ByVal Mensaje As String, ByVal TimeoutMs As Integer) As DTOProxyMensaje
        Using Cliente As TcpClient = _Listener.AcceptTcpClient()
            _Listener.Stop()
            Dim Flujo As NetworkStream = Cliente.GetStream()
            Flujo.ReadTimeout = TimeoutMs
            Escribir(Flujo, DTOProxyActualizacionEstadoBridge.DTOToXml(New DTOProxyActualizacionEstadoBridge))
            Dim Recibido As String = LeerHasta(Flujo, "<DTOProxyActualizacionEstadoBridge")
            UltimoEstado = New DTOProxyActualizacionEstadoBridge
            DTOProxyActualizacionEstadoBridge.DTOFromXml(Recibido, UltimoEstado)
            Console.WriteLine("Terminals: " & String.Join(", ", UltimoEstado.ListaPOS.Select(Function(p) p.EmpCod & "/" & p.TermCod)))

            Escribir(Flujo, DTOProxyMensaje.DTOToXml(New DTOProxyMensaje With {.EmpCod = EmpCod, .TermCod = TermCod, .Mensaje = Mensaje, .Timeout = TimeoutMs \ 1000}))
            Dim Respuesta As New DTOProxyMensaje
            DTOProxyMensaje.DTOFromXml(LeerHasta(Flujo, "<DTOProxyMensaje"), Respuesta)
            Return Respuesta
        End Using
    End Function

    ''' <summary>
    ''' Reads frames until one holds the given root element; others are printed and skipped.
    ''' </summary>
    Private Function LeerHasta(ByVal Flujo As NetworkStream, ByVal Raiz As String) As String
        Dim Buffer(8191) As Byte
        Do
            Dim Fin As Integer = _Pendiente.IndexOf(Chr(3))
            While Fin >= 0
                Dim Trama As String = _Pendiente.Substring(0, Fin).TrimStart(Chr(2))
                _Pendiente = _Pendiente.Substring(Fin + 1)
                If Trama.Contains(Raiz) Then Return Trama
                Console.WriteLine("Skipped: " & Trama)
                Fin = _Pendiente.IndexOf(Chr(3))
            End While
            Dim n As Integer = Flujo.Read(Buffer, 0, Buffer.Length)
            If n <= 0 Then Throw New Exception("Bridge closed the connection")
            _Pendiente &= Encoding.GetEncoding(28591).GetString(Buffer, 0, n)
        Loop
    End Function

    Private Sub Escribir(ByVal Flujo As NetworkStream, ByVal Texto As String)
        Dim Datos() As Byte = Encoding.GetEncoding(28591).GetBytes(Chr(2) & Texto & Chr(3))
        Flujo.Write(Datos, 0, Datos.Length)
    End Sub
End Class

Module Programa
    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: BridgeProxy PORT EMPCOD TERMCOD [MESSAGE]")
            Return 2
        End If
        Dim Proxy As New ProxyBridge(CInt(args(0)))
        Console.WriteLine("Bridge proxy stand-in listening on 127.0.0.1:" & Proxy.Puerto)
        Dim Respuesta As DTOProxyMensaje = Proxy.Consultar(args(1), args(2), If(args.Length > 3, args(3), "<INICMD>BVERQC<FINCMD><LRC>00006"), 60000)
        Console.WriteLine(If(Respuesta.EsException, "Exception: ", "Reply: ") & Respuesta.Mensaje)
        Return If(Respuesta.EsException, 1, 0)
    End Function
End Module
