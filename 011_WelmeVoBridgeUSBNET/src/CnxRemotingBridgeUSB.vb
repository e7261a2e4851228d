Imports System.Collections
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Serialization.Formatters
Imports WelmeVo.BridgeUSB.NET.BridgeUSB

''' <summary>
''' .NET Remoting TCP channel through which point-of-sale software reaches the bridge at
''' tcp://HOST:PUERTO/BridgeUSB (IBridgeUSB): it publishes the BridgeUSBImp instance the bridge
''' built, configured and linked to the bridge proxy.
''' A busy port makes Iniciar throw the SocketException that Bridge.ConstruirCnxBridge catches.
''' </summary>
Public Class CnxRemotingBridgeUSB

    Public Const URI_OBJETO As String = "BridgeUSB"

    Private Shared Instancia As CnxRemotingBridgeUSB
    Private Puerto As Integer
    Private Canal As TcpChannel
    Private ObjBridge As BridgeUSBImp

    Public Shared Function GetInstance() As CnxRemotingBridgeUSB
        If IsNothing(Instancia) Then
            Instancia = New CnxRemotingBridgeUSB
        End If
        Return Instancia
    End Function

    Public Sub SetPuerto(ByVal Puerto As Integer)
        Me.Puerto = Puerto
    End Sub

    Public Sub SetBridgeUSBInstance(ByVal Bridge As BridgeUSBImp)
        Me.ObjBridge = Bridge
    End Sub

    Public Sub Iniciar()
        Me.Canal = CrearCanal(URI_OBJETO, Me.Puerto)
        ChannelServices.RegisterChannel(Me.Canal, False)
        RemotingServices.Marshal(Me.ObjBridge, URI_OBJETO)
    End Sub

    Public Sub Detener()
        If Not IsNothing(Me.ObjBridge) Then
            RemotingServices.Disconnect(Me.ObjBridge)
        End If
        DetenerCanal(Me.Canal)
        Me.Canal = Nothing
    End Sub

    ''' <summary>
    ''' A named channel listening on Puerto; the listener is bound in the constructor, so a busy
    ''' port throws SocketException here. Full deserialization lets callers subscribe to events.
    ''' </summary>
    Friend Shared Function CrearCanal(ByVal Nombre As String, ByVal Puerto As Integer) As TcpChannel
        Dim Propiedades As New Hashtable
        Propiedades("name") = Nombre & Puerto
        Propiedades("port") = Puerto
        Dim Servidor As New BinaryServerFormatterSinkProvider
        Servidor.TypeFilterLevel = TypeFilterLevel.Full
        Return New TcpChannel(Propiedades, New BinaryClientFormatterSinkProvider, Servidor)
    End Function

    Friend Shared Sub DetenerCanal(ByVal Canal As TcpChannel)
        If Not IsNothing(Canal) Then
            Canal.StopListening(Nothing)
            ChannelServices.UnregisterChannel(Canal)
        End If
    End Sub

End Class
