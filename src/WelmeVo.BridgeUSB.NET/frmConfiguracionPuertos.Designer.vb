<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfiguracionPuertos
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfiguracionPuertos))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.PanelPersonalizado = New System.Windows.Forms.Panel()
        Me.NumPuerto = New System.Windows.Forms.NumericUpDown()
        Me.BtnAdd = New System.Windows.Forms.Button()
        Me.ListPuertos = New System.Windows.Forms.ListBox()
        Me.RadioPersonalizado = New System.Windows.Forms.RadioButton()
        Me.RadioTodos = New System.Windows.Forms.RadioButton()
        Me.BtnCancelar = New System.Windows.Forms.Button()
        Me.BtnAceptar = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.PanelPersonalizadoNombre = New System.Windows.Forms.Panel()
        Me.TextNombre = New System.Windows.Forms.TextBox()
        Me.BtnAddNombre = New System.Windows.Forms.Button()
        Me.ListNombres = New System.Windows.Forms.ListBox()
        Me.RadioNombrePersonalizado = New System.Windows.Forms.RadioButton()
        Me.RadioNombreTodos = New System.Windows.Forms.RadioButton()
        Me.GroupBox1.SuspendLayout()
        Me.PanelPersonalizado.SuspendLayout()
        CType(Me.NumPuerto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.PanelPersonalizadoNombre.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.PanelPersonalizado)
        Me.GroupBox1.Controls.Add(Me.RadioPersonalizado)
        Me.GroupBox1.Controls.Add(Me.RadioTodos)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(166, 202)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Puertos"
        '
        'PanelPersonalizado
        '
        Me.PanelPersonalizado.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PanelPersonalizado.Controls.Add(Me.NumPuerto)
        Me.PanelPersonalizado.Controls.Add(Me.BtnAdd)
        Me.PanelPersonalizado.Controls.Add(Me.ListPuertos)
        Me.PanelPersonalizado.Location = New System.Drawing.Point(9, 39)
        Me.PanelPersonalizado.Name = "PanelPersonalizado"
        Me.PanelPersonalizado.Size = New System.Drawing.Size(148, 147)
        Me.PanelPersonalizado.TabIndex = 4
        '
        'NumPuerto
        '
        Me.NumPuerto.Location = New System.Drawing.Point(12, 10)
        Me.NumPuerto.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumPuerto.Name = "NumPuerto"
        Me.NumPuerto.Size = New System.Drawing.Size(81, 20)
        Me.NumPuerto.TabIndex = 7
        Me.NumPuerto.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'BtnAdd
        '
        Me.BtnAdd.Location = New System.Drawing.Point(98, 7)
        Me.BtnAdd.Name = "BtnAdd"
        Me.BtnAdd.Size = New System.Drawing.Size(35, 23)
        Me.BtnAdd.TabIndex = 5
        Me.BtnAdd.Text = "+"
        Me.BtnAdd.UseVisualStyleBackColor = True
        '
        'ListPuertos
        '
        Me.ListPuertos.FormattingEnabled = True
        Me.ListPuertos.Location = New System.Drawing.Point(12, 36)
        Me.ListPuertos.Name = "ListPuertos"
        Me.ListPuertos.Size = New System.Drawing.Size(121, 95)
        Me.ListPuertos.TabIndex = 4
        '
        'RadioPersonalizado
        '
        Me.RadioPersonalizado.AutoSize = True
        Me.RadioPersonalizado.Location = New System.Drawing.Point(70, 16)
        Me.RadioPersonalizado.Name = "RadioPersonalizado"
        Me.RadioPersonalizado.Size = New System.Drawing.Size(91, 17)
        Me.RadioPersonalizado.TabIndex = 1
        Me.RadioPersonalizado.TabStop = True
        Me.RadioPersonalizado.Text = "Personalizado"
        Me.RadioPersonalizado.UseVisualStyleBackColor = True
        '
        'RadioTodos
        '
        Me.RadioTodos.AutoSize = True
        Me.RadioTodos.Location = New System.Drawing.Point(9, 16)
        Me.RadioTodos.Name = "RadioTodos"
        Me.RadioTodos.Size = New System.Drawing.Size(55, 17)
        Me.RadioTodos.TabIndex = 0
        Me.RadioTodos.TabStop = True
        Me.RadioTodos.Text = "Todos"
        Me.RadioTodos.UseVisualStyleBackColor = True
        '
        'BtnCancelar
        '
        Me.BtnCancelar.Location = New System.Drawing.Point(267, 224)
        Me.BtnCancelar.Name = "BtnCancelar"
        Me.BtnCancelar.Size = New System.Drawing.Size(78, 24)
        Me.BtnCancelar.TabIndex = 4
        Me.BtnCancelar.Text = "Cancelar"
        Me.BtnCancelar.UseVisualStyleBackColor = True
        '
        'BtnAceptar
        '
        Me.BtnAceptar.Location = New System.Drawing.Point(184, 224)
        Me.BtnAceptar.Name = "BtnAceptar"
        Me.BtnAceptar.Size = New System.Drawing.Size(77, 24)
        Me.BtnAceptar.TabIndex = 5
        Me.BtnAceptar.Text = "Aceptar"
        Me.BtnAceptar.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.PanelPersonalizadoNombre)
        Me.GroupBox2.Controls.Add(Me.RadioNombrePersonalizado)
        Me.GroupBox2.Controls.Add(Me.RadioNombreTodos)
        Me.GroupBox2.Location = New System.Drawing.Point(184, 6)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(166, 202)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Nombres"
        '
        'PanelPersonalizadoNombre
        '
        Me.PanelPersonalizadoNombre.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PanelPersonalizadoNombre.Controls.Add(Me.TextNombre)
        Me.PanelPersonalizadoNombre.Controls.Add(Me.BtnAddNombre)
        Me.PanelPersonalizadoNombre.Controls.Add(Me.ListNombres)
        Me.PanelPersonalizadoNombre.Location = New System.Drawing.Point(9, 39)
        Me.PanelPersonalizadoNombre.Name = "PanelPersonalizadoNombre"
        Me.PanelPersonalizadoNombre.Size = New System.Drawing.Size(148, 147)
        Me.PanelPersonalizadoNombre.TabIndex = 4
        '
        'TextNombre
        '
        Me.TextNombre.Location = New System.Drawing.Point(12, 10)
        Me.TextNombre.Name = "TextNombre"
        Me.TextNombre.Size = New System.Drawing.Size(80, 20)
        Me.TextNombre.TabIndex = 6
        '
        'BtnAddNombre
        '
        Me.BtnAddNombre.Location = New System.Drawing.Point(98, 7)
        Me.BtnAddNombre.Name = "BtnAddNombre"
        Me.BtnAddNombre.Size = New System.Drawing.Size(35, 23)
        Me.BtnAddNombre.TabIndex = 5
        Me.BtnAddNombre.Text = "+"
        Me.BtnAddNombre.UseVisualStyleBackColor = True
        '
        'ListNombres
        '
        Me.ListNombres.FormattingEnabled = True
        Me.ListNombres.Location = New System.Drawing.Point(12, 36)
        Me.ListNombres.Name = "ListNombres"
        Me.ListNombres.Size = New System.Drawing.Size(121, 95)
        Me.ListNombres.TabIndex = 4
        '
        'RadioNombrePersonalizado
        '
        Me.RadioNombrePersonalizado.AutoSize = True
        Me.RadioNombrePersonalizado.Location = New System.Drawing.Point(69, 16)
        Me.RadioNombrePersonalizado.Name = "RadioNombrePersonalizado"
        Me.RadioNombrePersonalizado.Size = New System.Drawing.Size(91, 17)
        Me.RadioNombrePersonalizado.TabIndex = 1
        Me.RadioNombrePersonalizado.TabStop = True
        Me.RadioNombrePersonalizado.Text = "Personalizado"
        Me.RadioNombrePersonalizado.UseVisualStyleBackColor = True
        '
        'RadioNombreTodos
        '
        Me.RadioNombreTodos.AutoSize = True
        Me.RadioNombreTodos.Location = New System.Drawing.Point(9, 16)
        Me.RadioNombreTodos.Name = "RadioNombreTodos"
        Me.RadioNombreTodos.Size = New System.Drawing.Size(55, 17)
        Me.RadioNombreTodos.TabIndex = 0
        Me.RadioNombreTodos.TabStop = True
        Me.RadioNombreTodos.Text = "Todos"
        Me.RadioNombreTodos.UseVisualStyleBackColor = True
        '
        'frmConfiguracionPuertos
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(358, 260)
        Me.Controls.Add(Me.BtnCancelar)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.BtnAceptar)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(206, 273)
        Me.Name = "frmConfiguracionPuertos"
        Me.Text = "TransAct Bridge - Dispositivos"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.PanelPersonalizado.ResumeLayout(False)
        CType(Me.NumPuerto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.PanelPersonalizadoNombre.ResumeLayout(False)
        Me.PanelPersonalizadoNombre.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents PanelPersonalizado As System.Windows.Forms.Panel
    Friend WithEvents NumPuerto As System.Windows.Forms.NumericUpDown
    Friend WithEvents BtnAdd As System.Windows.Forms.Button
    Friend WithEvents ListPuertos As System.Windows.Forms.ListBox
    Friend WithEvents RadioPersonalizado As System.Windows.Forms.RadioButton
    Friend WithEvents RadioTodos As System.Windows.Forms.RadioButton
    Friend WithEvents BtnCancelar As System.Windows.Forms.Button
    Friend WithEvents BtnAceptar As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents PanelPersonalizadoNombre As System.Windows.Forms.Panel
    Friend WithEvents TextNombre As System.Windows.Forms.TextBox
    Friend WithEvents BtnAddNombre As System.Windows.Forms.Button
    Friend WithEvents ListNombres As System.Windows.Forms.ListBox
    Friend WithEvents RadioNombrePersonalizado As System.Windows.Forms.RadioButton
    Friend WithEvents RadioNombreTodos As System.Windows.Forms.RadioButton

End Class
