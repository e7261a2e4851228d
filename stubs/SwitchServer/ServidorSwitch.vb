' STAND-IN for the payment switch that ETHRQC and ESMRQC requests are forwarded to (CnxTCPSwitch).
' A TCP server on 127.0.0.1: in framed mode it answers each Chr(2) ... Chr(3) message with
' Chr(2) & "OK|port|length|message" & Chr(3) and keeps the connection; in HTTP mode it reads the
' request, answers it with an HTTP 200 whose body is that same computed text, and closes.
' Usage: SwitchServer.exe PORT [http]   (PORT 0 picks a free port, printed at start)
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class ServidorSwitch
    Private ReadOnly _Listener As TcpListener
    Private ReadOnly _EsHttp As Boolean

    Public Sub New(ByVal Puerto As Integer, ByVal EsHttp As Boolean)
        _EsHttp = EsHttp
        _Listener = New TcpListener(IPAddress.Loopback, Puerto)
        _Listener.Start()
        Dim th As New Thread(AddressOf Aceptar) With {.IsBackground = True}
        th.Start()
    End Sub

    Public ReadOnly Property Puerto As Integer
        Get
            Return CType(_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Detener()
        _Listener.Stop()
    End Sub

    Public Function Responder(ByVal Mensaje As String) As String
        Return "OK|" & Puerto & "|" & Mensaje.Length & "|" & Mensaje
    End Function

    Private Sub Aceptar()
        Try
            Do
                Dim Cliente As TcpClient = _Listener.AcceptTcpClient()
                Dim th As New Thread(Sub() Atender(Cliente)) With {.IsBackground = True}
                th.Start()
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Atender(ByVal Cliente As TcpClient)
        Dim Flujo As NetworkStream = Cliente.GetStream()
        Dim Buffer(4095) As Byte
        Dim Pendiente As String = ""
        Try
            Do
                Dim n As Integer = Flujo.Read(Buffer, 0, Buffer.Length)
                If n <= 0 Then Exit Do
                Pendiente &= Encoding.GetEncoding(28591).GetString(Buffer, 0, n)
                If _EsHttp Then
                    ' The request is taken as whole once no more bytes come for 300 ms.
                    Thread.Sleep(300)
                    If Flujo.DataAvailable Then Continue Do
                    Dim Cuerpo As String = Responder(Pendiente)
                    Escribir(Flujo, "HTTP/1.1 200 OK" & vbCrLf & "Content-Length: " & Cuerpo.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & Cuerpo)
                    Console.WriteLine("HTTP " & Pendiente.Length & " bytes -> " & Cuerpo)
                    Exit Do
                End If
                Dim Fin As Integer = Pendiente.IndexOf(Chr(3))
                While Fin >= 0
                    Dim Mensaje As String = Pendiente.Substring(0, Fin).TrimStart(Chr(2))
                    Pendiente = Pendiente.Substring(Fin + 1)
                    Dim Respuesta As String = Responder(Mensaje)
                    Escribir(Flujo, Chr(2) & Respuesta & Chr(3))
                    Console.WriteLine(Mensaje & " -> " & Respuesta)
                    Fin = Pendiente.IndexOf(Chr(3))
                End While
            Loop
        Catch ex As Exception
        Finally
            Cliente.Close()
        End Try
    End Sub

    Private Sub Escribir(ByVal Flujo As NetworkStream, ByVal Texto As String)
        Dim Datos() As Byte = Encoding.GetEncoding(28591).GetBytes(Texto)
        Flujo.Write(Datos, 0, Datos.Length)
    End Sub
End Class

Module Programa
    Sub Main(ByVal args() As String)
        Dim Servidor As New ServidorSwitch(If(args.Length > 0, CInt(args(0)), 0), args.Length > 1 AndAlso args(1).ToLower = "http")
        Console.WriteLine("Switch stand-in listening on 127.0.0.1:" & Servidor.Puerto & If(args.Length > 1, " (" & args(1) & ")", ""))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
