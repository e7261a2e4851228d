Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A loopback port that nothing listens on now.
''' </summary>
Public Module Red
    Public Function PuertoLibre() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function
End Module
