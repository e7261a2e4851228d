Imports WelmeVo.BridgeUSB.NET.Impresion

''' <summary>
''' The channel through which point-of-sale software prints through the bridge at
''' tcp://HOST:PUERTO/Impresion (IImpresion): it publishes the ImpresionImp instance the bridge
''' built, so a print job from outside raises the same evtImprimiendo.
''' </summary>
Public Class CnxRemotingImpresion
    Inherits CnxRemoting

    Public Const URI_OBJETO As String = "Impresion"

    Private Shared Instancia As CnxRemotingImpresion

    Private Sub New()
        MyBase.New(URI_OBJETO)
    End Sub

    Public Shared Function GetInstance() As CnxRemotingImpresion
        If IsNothing(Instancia) Then
            Instancia = New CnxRemotingImpresion
        End If
        Return Instancia
    End Function

    Public Sub SetImpresionBridgeInstance(ByVal Impresion As ImpresionImp)
        Me.Objeto = Impresion
    End Sub

End Class
