<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfiguracionImpresora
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfiguracionImpresora))
        Me.lblImpresoraParaStandAlone = New System.Windows.Forms.Label()
        Me.btnGuardar = New System.Windows.Forms.Button()
        Me.cmbImpresoras = New System.Windows.Forms.ComboBox()
        Me.LblTipoImpresora = New System.Windows.Forms.Label()
        Me.cmbTipoImpresora = New System.Windows.Forms.ComboBox()
        Me.LblCantidadCopias = New System.Windows.Forms.Label()
        Me.spinCantidadCopias = New System.Windows.Forms.NumericUpDown()
        Me.chkSaltoDeLinea = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtMargen = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        CType(Me.spinCantidadCopias, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblImpresoraParaStandAlone
        '
        Me.lblImpresoraParaStandAlone.AutoSize = True
        Me.lblImpresoraParaStandAlone.Location = New System.Drawing.Point(27, 31)
        Me.lblImpresoraParaStandAlone.Name = "lblImpresoraParaStandAlone"
        Me.lblImpresoraParaStandAlone.Size = New System.Drawing.Size(135, 13)
        Me.lblImpresoraParaStandAlone.TabIndex = 1
        Me.lblImpresoraParaStandAlone.Text = "Impresora para StandAlone"
        '
        'btnGuardar
        '
        Me.btnGuardar.Location = New System.Drawing.Point(279, 165)
        Me.btnGuardar.Name = "btnGuardar"
        Me.btnGuardar.Size = New System.Drawing.Size(86, 27)
        Me.btnGuardar.TabIndex = 10
        Me.btnGuardar.Text = "Guardar"
        Me.btnGuardar.UseVisualStyleBackColor = True
        '
        'cmbImpresoras
        '
        Me.cmbImpresoras.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbImpresoras.FormattingEnabled = True
        Me.cmbImpresoras.Location = New System.Drawing.Point(168, 28)
        Me.cmbImpresoras.Name = "cmbImpresoras"
        Me.cmbImpresoras.Size = New System.Drawing.Size(198, 21)
        Me.cmbImpresoras.TabIndex = 3
        '
        'LblTipoImpresora
        '
        Me.LblTipoImpresora.AutoSize = True
        Me.LblTipoImpresora.Location = New System.Drawing.Point(70, 63)
        Me.LblTipoImpresora.Name = "LblTipoImpresora"
        Me.LblTipoImpresora.Size = New System.Drawing.Size(92, 13)
        Me.LblTipoImpresora.TabIndex = 4
        Me.LblTipoImpresora.Text = "Tipo de Impresora"
        '
        'cmbTipoImpresora
        '
        Me.cmbTipoImpresora.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipoImpresora.FormattingEnabled = True
        Me.cmbTipoImpresora.Location = New System.Drawing.Point(168, 63)
        Me.cmbTipoImpresora.Name = "cmbTipoImpresora"
        Me.cmbTipoImpresora.Size = New System.Drawing.Size(198, 21)
        Me.cmbTipoImpresora.TabIndex = 4
        '
        'LblCantidadCopias
        '
        Me.LblCantidadCopias.AutoSize = True
        Me.LblCantidadCopias.Location = New System.Drawing.Point(64, 97)
        Me.LblCantidadCopias.Name = "LblCantidadCopias"
        Me.LblCantidadCopias.Size = New System.Drawing.Size(98, 13)
        Me.LblCantidadCopias.TabIndex = 6
        Me.LblCantidadCopias.Text = "Cantidad de copias"
        '
        'spinCantidadCopias
        '
        Me.spinCantidadCopias.Location = New System.Drawing.Point(168, 95)
        Me.spinCantidadCopias.Name = "spinCantidadCopias"
        Me.spinCantidadCopias.Size = New System.Drawing.Size(57, 20)
        Me.spinCantidadCopias.TabIndex = 5
        Me.spinCantidadCopias.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'chkSaltoDeLinea
        '
        Me.chkSaltoDeLinea.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkSaltoDeLinea.Location = New System.Drawing.Point(269, 97)
        Me.chkSaltoDeLinea.Margin = New System.Windows.Forms.Padding(2)
        Me.chkSaltoDeLinea.Name = "chkSaltoDeLinea"
        Me.chkSaltoDeLinea.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkSaltoDeLinea.Size = New System.Drawing.Size(96, 20)
        Me.chkSaltoDeLinea.TabIndex = 7
        Me.chkSaltoDeLinea.Text = "Salto de Linea"
        Me.chkSaltoDeLinea.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(70, 130)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(93, 14)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Margen Izquierdo"
        '
        'txtMargen
        '
        Me.txtMargen.Location = New System.Drawing.Point(168, 128)
        Me.txtMargen.Margin = New System.Windows.Forms.Padding(2)
        Me.txtMargen.MaxLength = 2
        Me.txtMargen.Name = "txtMargen"
        Me.txtMargen.Size = New System.Drawing.Size(58, 20)
        Me.txtMargen.TabIndex = 6
        Me.txtMargen.Text = "0"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(166, 148)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(59, 14)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "0 Defecto"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(280, 119)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(96, 14)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Espacio entre lineas"
        '
        'frmConfiguracionImpresora
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(388, 202)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtMargen)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.chkSaltoDeLinea)
        Me.Controls.Add(Me.spinCantidadCopias)
        Me.Controls.Add(Me.LblCantidadCopias)
        Me.Controls.Add(Me.cmbTipoImpresora)
        Me.Controls.Add(Me.LblTipoImpresora)
        Me.Controls.Add(Me.cmbImpresoras)
        Me.Controls.Add(Me.btnGuardar)
        Me.Controls.Add(Me.lblImpresoraParaStandAlone)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfiguracionImpresora"
        Me.Text = "DorleNix Bridge -Impresión"
        CType(Me.spinCantidadCopias, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblImpresoraParaStandAlone As System.Windows.Forms.Label
    Friend WithEvents btnGuardar As System.Windows.Forms.Button
    Friend WithEvents cmbImpresoras As System.Windows.Forms.ComboBox
    Friend WithEvents LblTipoImpresora As System.Windows.Forms.Label
    Friend WithEvents cmbTipoImpresora As System.Windows.Forms.ComboBox
    Friend WithEvents LblCantidadCopias As System.Windows.Forms.Label
    Friend WithEvents spinCantidadCopias As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkSaltoDeLinea As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtMargen As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
End Class
