Imports System.Collections.Specialized

''' <summary>
''' Notice of a terminal that connects or goes. Bridge places it at the top right of the work
''' area; each AgregarPOS adds a Notification to the list shown, and each notice leaves after
''' SEGUNDOS_AVISO seconds, the window hiding itself when none is left. AgregarPOS may be called
''' from the terminals' threads, so it passes itself to the window's thread.
''' </summary>
Public Class frmNuevoPinPad

    Private Const SEGUNDOS_AVISO As Integer = 10
    Private Const ALTO_AVISO As Integer = 56

    Private WithEvents Avisos As New Notifications
    Private UltimoId As Integer = 0

    Public Sub New()
        InitializeComponent()
        ' The handle exists from the start, so InvokeRequired tells a terminal's thread apart.
        Me.CreateHandle()
        Me.tmrAviso.Interval = SEGUNDOS_AVISO * 1000
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub AgregarPOS(Emp As String, Trm As String, Modelo As String, NroSerie As String, Desconectado As Boolean)
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of String, String, String, String, Boolean)(AddressOf AgregarPOS), Emp, Trm, Modelo, NroSerie, Desconectado)
            Return
        End If

        UltimoId += 1
        Dim Aviso As New Notification
        Aviso.Id = UltimoId
        Aviso.Title = If(Desconectado, "POS desconectado", "POS conectado")
        Aviso.Message = "Empresa " & Emp & " - Terminal " & Trm & vbCrLf & Modelo & " - Serie " & NroSerie
        Aviso.Fondo = If(Desconectado, "LightCoral", "LightGreen")
        Me.Avisos.Add(Aviso)

        If Not Me.Visible Then
            Me.Show()
        End If
        Me.tmrAviso.Stop()
        Me.tmrAviso.Start()
    End Sub

    Private Sub Avisos_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles Avisos.CollectionChanged
        Me.pnlAvisos.Controls.Clear()
        For Each Aviso As Notification In Me.Avisos
            Dim lbl As New Label
            lbl.AutoSize = False
            lbl.Size = New Size(Me.pnlAvisos.ClientSize.Width - 6, ALTO_AVISO - 6)
            lbl.BackColor = Color.FromName(Aviso.Fondo)
            lbl.Text = Aviso.Title & vbCrLf & Aviso.Message
            Me.pnlAvisos.Controls.Add(lbl)
        Next
        Me.ClientSize = New Size(Me.ClientSize.Width, Math.Max(1, Me.Avisos.Count) * ALTO_AVISO)
    End Sub

    Private Sub tmrAviso_Tick(sender As Object, e As EventArgs) Handles tmrAviso.Tick
        If Me.Avisos.Count > 0 Then
            Me.Avisos.RemoveAt(0)
        End If
        If Me.Avisos.Count = 0 Then
            Me.tmrAviso.Stop()
            Me.Hide()
        End If
    End Sub

End Class
