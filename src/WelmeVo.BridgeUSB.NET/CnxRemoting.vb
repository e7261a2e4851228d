Imports System.Collections
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Serialization.Formatters

''' <summary>
''' .NET Remoting TCP channel that publishes one object the bridge built at tcp://HOST:PUERTO/Uri.
''' A busy port makes Iniciar throw the SocketException that Bridge catches; Detener then frees
''' what Iniciar made, so Iniciar can be retried on another port.
''' </summary>
Public MustInherit Class CnxRemoting

    Private ReadOnly Uri As String
    Private Puerto As Integer
    Private Canal As TcpChannel
    Protected Objeto As MarshalByRefObject

    Protected Sub New(ByVal Uri As String)
        Me.Uri = Uri
    End Sub

    Public Sub SetPuerto(ByVal Puerto As Integer)
        Me.Puerto = Puerto
    End Sub

    ''' <summary>
    ''' A named channel listening on Puerto; the listener is bound in the constructor, so a busy
    ''' port throws SocketException here. Full deserialization lets callers subscribe to events.
    ''' </summary>
    Public Sub Iniciar()
        Dim Propiedades As New Hashtable
        Propiedades("name") = Me.Uri & Me.Puerto
        Propiedades("port") = Me.Puerto
        Dim Servidor As New BinaryServerFormatterSinkProvider
        Servidor.TypeFilterLevel = TypeFilterLevel.Full
        Me.Canal = New TcpChannel(Propiedades, New BinaryClientFormatterSinkProvider, Servidor)
        ChannelServices.RegisterChannel(Me.Canal, False)
        RemotingServices.Marshal(Me.Objeto, Me.Uri)
    End Sub

    Public Sub Detener()
        If Not IsNothing(Me.Objeto) Then
            RemotingServices.Disconnect(Me.Objeto)
        End If
        If Not IsNothing(Me.Canal) Then
            Me.Canal.StopListening(Nothing)
            ChannelServices.UnregisterChannel(Me.Canal)
        End If
        Me.Canal = Nothing
    End Sub

End Class
