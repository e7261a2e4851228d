<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNuevoPinPad
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnlAvisos = New System.Windows.Forms.FlowLayoutPanel()
        Me.tmrAviso = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'pnlAvisos
        '
        Me.pnlAvisos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlAvisos.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.pnlAvisos.Name = "pnlAvisos"
        Me.pnlAvisos.WrapContents = False
        '
        'frmNuevoPinPad
        '
        Me.ClientSize = New System.Drawing.Size(320, 56)
        Me.Controls.Add(Me.pnlAvisos)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmNuevoPinPad"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "TransAct POS"
        Me.TopMost = True
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents pnlAvisos As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents tmrAviso As System.Windows.Forms.Timer

End Class
