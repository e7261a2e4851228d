<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEstadoConexiones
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEstadoConexiones))
        Me.grdPOS = New System.Windows.Forms.DataGridView()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblPuertoBridge = New System.Windows.Forms.Label()
        Me.lblPuertoImpresion = New System.Windows.Forms.Label()
        Me.lblProxy = New System.Windows.Forms.Label()
        Me.btnActualizar = New System.Windows.Forms.Button()
        CType(Me.grdPOS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grdPOS
        '
        Me.grdPOS.AllowUserToAddRows = False
        Me.grdPOS.AllowUserToDeleteRows = False
        Me.grdPOS.Location = New System.Drawing.Point(12, 12)
        Me.grdPOS.Name = "grdPOS"
        Me.grdPOS.ReadOnly = True
        Me.grdPOS.Size = New System.Drawing.Size(560, 180)
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Location = New System.Drawing.Point(12, 204)
        Me.lblVersion.Name = "lblVersion"
        '
        'lblPuertoBridge
        '
        Me.lblPuertoBridge.AutoSize = True
        Me.lblPuertoBridge.Location = New System.Drawing.Point(12, 226)
        Me.lblPuertoBridge.Name = "lblPuertoBridge"
        '
        'lblPuertoImpresion
        '
        Me.lblPuertoImpresion.AutoSize = True
        Me.lblPuertoImpresion.Location = New System.Drawing.Point(12, 248)
        Me.lblPuertoImpresion.Name = "lblPuertoImpresion"
        '
        'lblProxy
        '
        Me.lblProxy.AutoSize = True
        Me.lblProxy.Location = New System.Drawing.Point(12, 270)
        Me.lblProxy.Name = "lblProxy"
        Me.lblProxy.Text = "Proxy: -"
        '
        'btnActualizar
        '
        Me.btnActualizar.Location = New System.Drawing.Point(472, 204)
        Me.btnActualizar.Name = "btnActualizar"
        Me.btnActualizar.Size = New System.Drawing.Size(100, 26)
        Me.btnActualizar.Text = "Actualizar"
        '
        'frmEstadoConexiones
        '
        Me.ClientSize = New System.Drawing.Size(584, 300)
        Me.Controls.Add(Me.grdPOS)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.lblPuertoBridge)
        Me.Controls.Add(Me.lblPuertoImpresion)
        Me.Controls.Add(Me.lblProxy)
        Me.Controls.Add(Me.btnActualizar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmEstadoConexiones"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Estado de Conexiones"
        CType(Me.grdPOS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents grdPOS As System.Windows.Forms.DataGridView
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblPuertoBridge As System.Windows.Forms.Label
    Friend WithEvents lblPuertoImpresion As System.Windows.Forms.Label
    Friend WithEvents lblProxy As System.Windows.Forms.Label
    Friend WithEvents btnActualizar As System.Windows.Forms.Button

End Class
