Imports WelmeVo.BridgeUSB.NET.BridgeUSB

''' <summary>
''' The channel through which point-of-sale software reaches the bridge at
''' tcp://HOST:PUERTO/BridgeUSB (IBridgeUSB): it publishes the BridgeUSBImp instance the bridge
''' built, configured and linked to the bridge proxy.
''' </summary>
Public Class CnxRemotingBridgeUSB
    Inherits CnxRemoting

    Public Const URI_OBJETO As String = "BridgeUSB"

    Private Shared Instancia As CnxRemotingBridgeUSB

    Private Sub New()
        MyBase.New(URI_OBJETO)
    End Sub

    Public Shared Function GetInstance() As CnxRemotingBridgeUSB
        If IsNothing(Instancia) Then
            Instancia = New CnxRemotingBridgeUSB
        End If
        Return Instancia
    End Function

    Public Sub SetBridgeUSBInstance(ByVal Bridge As BridgeUSBImp)
        Me.Objeto = Bridge
    End Sub

End Class
