Imports WelmeVo.BridgeUSB.NET.Interface.IBridgeUSB
Imports WelmeVo.BridgeUSB.NET.Interface.IImpresion

''' <summary>
''' Connections window: the terminals from ListaDePOSConectados, the bridge's and the printing
''' ports, the version, and the proxy link's state, which it asks for with ActualizarEstadoProxy
''' and receives through the ProxyEstadoConexion event (possibly on another thread).
''' </summary>
Public Class frmEstadoConexiones

    Private WithEvents ObjBridge As IBridgeUSB
    Private ObjImpresion As IImpresion

    Public Sub New(ByVal Bridge As IBridgeUSB, ByVal Impresion As IImpresion, ByVal Version As String)
        InitializeComponent()
        Me.ObjBridge = Bridge
        Me.ObjImpresion = Impresion
        Me.lblVersion.Text = "Versión: " & Version
    End Sub

    Private Sub frmEstadoConexiones_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.ActualizarDatos()
    End Sub

    Private Sub btnActualizar_Click(sender As Object, e As EventArgs) Handles btnActualizar.Click
        Me.ActualizarDatos()
    End Sub

    Private Sub ActualizarDatos()
        Me.lblPuertoBridge.Text = "Puerto Bridge USB: " & Me.ObjBridge.PuertoBridge
        Me.lblPuertoImpresion.Text = "Puerto Impresión: " & Me.ObjImpresion.PuertoImpresion
        Me.grdPOS.DataSource = Me.ObjBridge.ListaDePOSConectados()
        Me.ObjBridge.ActualizarEstadoProxy()
    End Sub

    Private Sub MostrarEstadoProxy(Estado As String, IpServer As String, Puerto As String) Handles ObjBridge.ProxyEstadoConexion
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String, String, String)(AddressOf MostrarEstadoProxy), Estado, IpServer, Puerto)
            Return
        End If
        Me.lblProxy.Text = "Proxy: " & Estado & " " & IpServer & ":" & Puerto
    End Sub

    Private Sub frmEstadoConexiones_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Lets go of the bridge's event, which would otherwise keep calling a closed window.
        Me.ObjBridge = Nothing
    End Sub

End Class
