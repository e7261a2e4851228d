Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports WelmeVo.BridgeUSB.NET.Impresion

''' <summary>
''' .NET Remoting TCP channel through which point-of-sale software prints through the bridge at
''' tcp://HOST:PUERTO/Impresion (IImpresion): it publishes the ImpresionImp instance the bridge
''' built, so a print job from outside raises the same evtImprimiendo. A busy port makes Iniciar
''' throw the SocketException that Bridge.ConstruirCnxImpresion catches.
''' </summary>
Public Class CnxRemotingImpresion

    Public Const URI_OBJETO As String = "Impresion"

    Private Shared Instancia As CnxRemotingImpresion
    Private Puerto As Integer
    Private Canal As TcpChannel
    Private ObjImpresion As ImpresionImp

    Public Shared Function GetInstance() As CnxRemotingImpresion
        If IsNothing(Instancia) Then
            Instancia = New CnxRemotingImpresion
        End If
        Return Instancia
    End Function

    Public Sub SetPuerto(ByVal Puerto As Integer)
        Me.Puerto = Puerto
    End Sub

    Public Sub SetImpresionBridgeInstance(ByVal Impresion As ImpresionImp)
        Me.ObjImpresion = Impresion
    End Sub

    Public Sub Iniciar()
        Me.Canal = CnxRemotingBridgeUSB.CrearCanal(URI_OBJETO, Me.Puerto)
        ChannelServices.RegisterChannel(Me.Canal, False)
        RemotingServices.Marshal(Me.ObjImpresion, URI_OBJETO)
    End Sub

    Public Sub Detener()
        If Not IsNothing(Me.ObjImpresion) Then
            RemotingServices.Disconnect(Me.ObjImpresion)
        End If
        CnxRemotingBridgeUSB.DetenerCanal(Me.Canal)
        Me.Canal = Nothing
    End Sub

End Class
