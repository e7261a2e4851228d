''' <summary>
''' Main window of the desktop program. It stays out of sight, minimized and transparent (the tray icon
''' is the program's face), and keeps the message loop of IniciarConGUI's ShowDialog running; when it closes it
''' raises evtCerrandose, which leads to Bridge.ForzarCierre.
''' </summary>
Public Class frmPrincipal

    Public Event evtCerrandose()

    Private Sub frmPrincipal_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RaiseEvent evtCerrandose()
    End Sub

End Class
