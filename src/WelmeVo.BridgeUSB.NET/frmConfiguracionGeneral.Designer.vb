<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfiguracionGeneral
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfiguracionGeneral))
        Me.txtUrlBuscarActualizacion = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtTOConexionSwitch = New System.Windows.Forms.NumericUpDown()
        Me.LblCantidadCopias = New System.Windows.Forms.Label()
        Me.cmbTipoEncriptacionSwitch = New System.Windows.Forms.ComboBox()
        Me.cmbModoAplicarActualizacion = New System.Windows.Forms.ComboBox()
        Me.btnGuardar = New System.Windows.Forms.Button()
        Me.lblImpresoraParaStandAlone = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtUrlDescargarActualizacion = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtUrlConfirmacionActualizacion = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.chkBridgeModoImpresion = New System.Windows.Forms.CheckBox()
        Me.chkBridgeProxy = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtBridgeNombrePrograma = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtLauncherNombrePrograma = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtDirectorioDescarga = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.chkTrazaEncendida = New System.Windows.Forms.CheckBox()
        Me.txtTOConexionPOS = New System.Windows.Forms.NumericUpDown()
        Me.txtLauncherDemora = New System.Windows.Forms.NumericUpDown()
        Me.txtPuertoImpresion = New System.Windows.Forms.NumericUpDown()
        Me.txtPuertoBridge = New System.Windows.Forms.NumericUpDown()
        Me.txtMilisegReencuestaBridge = New System.Windows.Forms.NumericUpDown()
        Me.txtHoraAplicarActualizacion = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.chkModoRecuperacion = New System.Windows.Forms.CheckBox()
        Me.btnCancelar = New System.Windows.Forms.Button()
        Me.txtBridgeProxyDireccion = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.txtBridgeProxyPuerto = New System.Windows.Forms.NumericUpDown()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.chkModoInactivo = New System.Windows.Forms.CheckBox()
        Me.chkUsaApiJava = New System.Windows.Forms.CheckBox()
        Me.txtPuertoApiJava = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        CType(Me.txtTOConexionSwitch, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtTOConexionPOS, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtLauncherDemora, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPuertoImpresion, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPuertoBridge, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtMilisegReencuestaBridge, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtBridgeProxyPuerto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtUrlBuscarActualizacion
        '
        Me.txtUrlBuscarActualizacion.Location = New System.Drawing.Point(143, 15)
        Me.txtUrlBuscarActualizacion.Margin = New System.Windows.Forms.Padding(2)
        Me.txtUrlBuscarActualizacion.MaxLength = 32767
        Me.txtUrlBuscarActualizacion.Name = "txtUrlBuscarActualizacion"
        Me.txtUrlBuscarActualizacion.Size = New System.Drawing.Size(471, 20)
        Me.txtUrlBuscarActualizacion.TabIndex = 18
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(6, 131)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(103, 14)
        Me.Label1.TabIndex = 21
        Me.Label1.Text = "Puerto Bridge USB"
        '
        'txtTOConexionSwitch
        '
        Me.txtTOConexionSwitch.Location = New System.Drawing.Point(145, 219)
        Me.txtTOConexionSwitch.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.txtTOConexionSwitch.Name = "txtTOConexionSwitch"
        Me.txtTOConexionSwitch.Size = New System.Drawing.Size(72, 20)
        Me.txtTOConexionSwitch.TabIndex = 17
        '
        'LblCantidadCopias
        '
        Me.LblCantidadCopias.AutoSize = True
        Me.LblCantidadCopias.Location = New System.Drawing.Point(6, 159)
        Me.LblCantidadCopias.Name = "LblCantidadCopias"
        Me.LblCantidadCopias.Size = New System.Drawing.Size(85, 13)
        Me.LblCantidadCopias.TabIndex = 19
        Me.LblCantidadCopias.Text = "Puerto impresión"
        '
        'cmbTipoEncriptacionSwitch
        '
        Me.cmbTipoEncriptacionSwitch.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipoEncriptacionSwitch.FormattingEnabled = True
        Me.cmbTipoEncriptacionSwitch.Location = New System.Drawing.Point(140, 185)
        Me.cmbTipoEncriptacionSwitch.Name = "cmbTipoEncriptacionSwitch"
        Me.cmbTipoEncriptacionSwitch.Size = New System.Drawing.Size(211, 21)
        Me.cmbTipoEncriptacionSwitch.TabIndex = 15
        '
        'cmbModoAplicarActualizacion
        '
        Me.cmbModoAplicarActualizacion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbModoAplicarActualizacion.FormattingEnabled = True
        Me.cmbModoAplicarActualizacion.Location = New System.Drawing.Point(143, 377)
        Me.cmbModoAplicarActualizacion.Name = "cmbModoAplicarActualizacion"
        Me.cmbModoAplicarActualizacion.Size = New System.Drawing.Size(208, 21)
        Me.cmbModoAplicarActualizacion.TabIndex = 14
        '
        'btnGuardar
        '
        Me.btnGuardar.Location = New System.Drawing.Point(312, 460)
        Me.btnGuardar.Name = "btnGuardar"
        Me.btnGuardar.Size = New System.Drawing.Size(170, 36)
        Me.btnGuardar.TabIndex = 22
        Me.btnGuardar.Text = "Guardar"
        Me.btnGuardar.UseVisualStyleBackColor = True
        '
        'lblImpresoraParaStandAlone
        '
        Me.lblImpresoraParaStandAlone.AutoSize = True
        Me.lblImpresoraParaStandAlone.Location = New System.Drawing.Point(8, 19)
        Me.lblImpresoraParaStandAlone.Name = "lblImpresoraParaStandAlone"
        Me.lblImpresoraParaStandAlone.Size = New System.Drawing.Size(105, 13)
        Me.lblImpresoraParaStandAlone.TabIndex = 13
        Me.lblImpresoraParaStandAlone.Text = "Buscar actualización"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 56)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(121, 13)
        Me.Label4.TabIndex = 25
        Me.Label4.Text = "Descargar actualización"
        '
        'txtUrlDescargarActualizacion
        '
        Me.txtUrlDescargarActualizacion.Location = New System.Drawing.Point(143, 52)
        Me.txtUrlDescargarActualizacion.Margin = New System.Windows.Forms.Padding(2)
        Me.txtUrlDescargarActualizacion.MaxLength = 32767
        Me.txtUrlDescargarActualizacion.Name = "txtUrlDescargarActualizacion"
        Me.txtUrlDescargarActualizacion.Size = New System.Drawing.Size(471, 20)
        Me.txtUrlDescargarActualizacion.TabIndex = 26
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 93)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(116, 13)
        Me.Label5.TabIndex = 25
        Me.Label5.Text = "Confirmar actualización"
        '
        'txtUrlConfirmacionActualizacion
        '
        Me.txtUrlConfirmacionActualizacion.Location = New System.Drawing.Point(143, 89)
        Me.txtUrlConfirmacionActualizacion.Margin = New System.Windows.Forms.Padding(2)
        Me.txtUrlConfirmacionActualizacion.MaxLength = 32767
        Me.txtUrlConfirmacionActualizacion.Name = "txtUrlConfirmacionActualizacion"
        Me.txtUrlConfirmacionActualizacion.Size = New System.Drawing.Size(471, 20)
        Me.txtUrlConfirmacionActualizacion.TabIndex = 26
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(3, 191)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(124, 13)
        Me.Label6.TabIndex = 29
        Me.Label6.Text = "Tipo encriptación Switch"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(2, 223)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(140, 13)
        Me.Label7.TabIndex = 31
        Me.Label7.Text = "Timeout conexión Switch (s)"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(386, 124)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(145, 13)
        Me.Label8.TabIndex = 33
        Me.Label8.Text = "Timeout conexión POS (seg.)"
        '
        'chkBridgeModoImpresion
        '
        Me.chkBridgeModoImpresion.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkBridgeModoImpresion.Location = New System.Drawing.Point(453, 155)
        Me.chkBridgeModoImpresion.Margin = New System.Windows.Forms.Padding(2)
        Me.chkBridgeModoImpresion.Name = "chkBridgeModoImpresion"
        Me.chkBridgeModoImpresion.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkBridgeModoImpresion.Size = New System.Drawing.Size(163, 20)
        Me.chkBridgeModoImpresion.TabIndex = 35
        Me.chkBridgeModoImpresion.Text = "Bridge modo impresión"
        Me.chkBridgeModoImpresion.UseVisualStyleBackColor = True
        '
        'chkBridgeProxy
        '
        Me.chkBridgeProxy.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkBridgeProxy.Location = New System.Drawing.Point(453, 184)
        Me.chkBridgeProxy.Margin = New System.Windows.Forms.Padding(2)
        Me.chkBridgeProxy.Name = "chkBridgeProxy"
        Me.chkBridgeProxy.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkBridgeProxy.Size = New System.Drawing.Size(163, 20)
        Me.chkBridgeProxy.TabIndex = 36
        Me.chkBridgeProxy.Text = "Utiliza Bridge Proxy"
        Me.chkBridgeProxy.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(4, 416)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(112, 13)
        Me.Label2.TabIndex = 37
        Me.Label2.Text = "Reencuesta Bridge (s)"
        '
        'txtBridgeNombrePrograma
        '
        Me.txtBridgeNombrePrograma.Location = New System.Drawing.Point(143, 250)
        Me.txtBridgeNombrePrograma.Margin = New System.Windows.Forms.Padding(2)
        Me.txtBridgeNombrePrograma.MaxLength = 32767
        Me.txtBridgeNombrePrograma.Name = "txtBridgeNombrePrograma"
        Me.txtBridgeNombrePrograma.Size = New System.Drawing.Size(208, 20)
        Me.txtBridgeNombrePrograma.TabIndex = 40
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 255)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(124, 13)
        Me.Label3.TabIndex = 39
        Me.Label3.Text = "Nombre programa Bridge"
        '
        'txtLauncherNombrePrograma
        '
        Me.txtLauncherNombrePrograma.Location = New System.Drawing.Point(143, 284)
        Me.txtLauncherNombrePrograma.Margin = New System.Windows.Forms.Padding(2)
        Me.txtLauncherNombrePrograma.MaxLength = 32767
        Me.txtLauncherNombrePrograma.Name = "txtLauncherNombrePrograma"
        Me.txtLauncherNombrePrograma.Size = New System.Drawing.Size(208, 20)
        Me.txtLauncherNombrePrograma.TabIndex = 42
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(2, 288)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(139, 13)
        Me.Label9.TabIndex = 41
        Me.Label9.Text = "Nombre programa Launcher"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(4, 319)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(106, 13)
        Me.Label10.TabIndex = 43
        Me.Label10.Text = "Demora Launcher (s)"
        '
        'txtDirectorioDescarga
        '
        Me.txtDirectorioDescarga.Location = New System.Drawing.Point(546, 283)
        Me.txtDirectorioDescarga.Margin = New System.Windows.Forms.Padding(2)
        Me.txtDirectorioDescarga.MaxLength = 32767
        Me.txtDirectorioDescarga.Name = "txtDirectorioDescarga"
        Me.txtDirectorioDescarga.Size = New System.Drawing.Size(72, 20)
        Me.txtDirectorioDescarga.TabIndex = 46
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(404, 287)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(137, 13)
        Me.Label11.TabIndex = 45
        Me.Label11.Text = "Nombre directorio descarga"
        '
        'chkTrazaEncendida
        '
        Me.chkTrazaEncendida.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkTrazaEncendida.Location = New System.Drawing.Point(455, 317)
        Me.chkTrazaEncendida.Margin = New System.Windows.Forms.Padding(2)
        Me.chkTrazaEncendida.Name = "chkTrazaEncendida"
        Me.chkTrazaEncendida.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkTrazaEncendida.Size = New System.Drawing.Size(163, 20)
        Me.chkTrazaEncendida.TabIndex = 47
        Me.chkTrazaEncendida.Text = "Traza encendida"
        Me.chkTrazaEncendida.UseVisualStyleBackColor = True
        '
        'txtTOConexionPOS
        '
        Me.txtTOConexionPOS.Location = New System.Drawing.Point(538, 120)
        Me.txtTOConexionPOS.Maximum = New Decimal(New Integer() {99999999, 0, 0, 0})
        Me.txtTOConexionPOS.Name = "txtTOConexionPOS"
        Me.txtTOConexionPOS.Size = New System.Drawing.Size(76, 20)
        Me.txtTOConexionPOS.TabIndex = 48
        '
        'txtLauncherDemora
        '
        Me.txtLauncherDemora.Location = New System.Drawing.Point(143, 314)
        Me.txtLauncherDemora.Maximum = New Decimal(New Integer() {99999999, 0, 0, 0})
        Me.txtLauncherDemora.Name = "txtLauncherDemora"
        Me.txtLauncherDemora.Size = New System.Drawing.Size(72, 20)
        Me.txtLauncherDemora.TabIndex = 49
        '
        'txtPuertoImpresion
        '
        Me.txtPuertoImpresion.Location = New System.Drawing.Point(143, 156)
        Me.txtPuertoImpresion.Maximum = New Decimal(New Integer() {65534, 0, 0, 0})
        Me.txtPuertoImpresion.Name = "txtPuertoImpresion"
        Me.txtPuertoImpresion.Size = New System.Drawing.Size(72, 20)
        Me.txtPuertoImpresion.TabIndex = 50
        '
        'txtPuertoBridge
        '
        Me.txtPuertoBridge.Location = New System.Drawing.Point(143, 124)
        Me.txtPuertoBridge.Maximum = New Decimal(New Integer() {65534, 0, 0, 0})
        Me.txtPuertoBridge.Name = "txtPuertoBridge"
        Me.txtPuertoBridge.Size = New System.Drawing.Size(72, 20)
        Me.txtPuertoBridge.TabIndex = 51
        '
        'txtMilisegReencuestaBridge
        '
        Me.txtMilisegReencuestaBridge.Location = New System.Drawing.Point(143, 413)
        Me.txtMilisegReencuestaBridge.Maximum = New Decimal(New Integer() {99999999, 0, 0, 0})
        Me.txtMilisegReencuestaBridge.Name = "txtMilisegReencuestaBridge"
        Me.txtMilisegReencuestaBridge.Size = New System.Drawing.Size(72, 20)
        Me.txtMilisegReencuestaBridge.TabIndex = 52
        '
        'txtHoraAplicarActualizacion
        '
        Me.txtHoraAplicarActualizacion.Location = New System.Drawing.Point(143, 345)
        Me.txtHoraAplicarActualizacion.Margin = New System.Windows.Forms.Padding(2)
        Me.txtHoraAplicarActualizacion.MaxLength = 32767
        Me.txtHoraAplicarActualizacion.Name = "txtHoraAplicarActualizacion"
        Me.txtHoraAplicarActualizacion.Size = New System.Drawing.Size(208, 20)
        Me.txtHoraAplicarActualizacion.TabIndex = 53
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(2, 348)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(129, 13)
        Me.Label12.TabIndex = 54
        Me.Label12.Text = "Hora aplicar actualización"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(3, 380)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(133, 13)
        Me.Label13.TabIndex = 55
        Me.Label13.Text = "Modo aplicar actualización"
        '
        'chkModoRecuperacion
        '
        Me.chkModoRecuperacion.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkModoRecuperacion.Location = New System.Drawing.Point(422, 348)
        Me.chkModoRecuperacion.Margin = New System.Windows.Forms.Padding(2)
        Me.chkModoRecuperacion.Name = "chkModoRecuperacion"
        Me.chkModoRecuperacion.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkModoRecuperacion.Size = New System.Drawing.Size(196, 20)
        Me.chkModoRecuperacion.TabIndex = 58
        Me.chkModoRecuperacion.Text = "Modo recuperación ante errores"
        Me.chkModoRecuperacion.UseVisualStyleBackColor = True
        '
        'btnCancelar
        '
        Me.btnCancelar.Location = New System.Drawing.Point(136, 460)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(170, 36)
        Me.btnCancelar.TabIndex = 60
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.UseVisualStyleBackColor = True
        '
        'txtBridgeProxyDireccion
        '
        Me.txtBridgeProxyDireccion.Location = New System.Drawing.Point(518, 216)
        Me.txtBridgeProxyDireccion.Margin = New System.Windows.Forms.Padding(2)
        Me.txtBridgeProxyDireccion.MaxLength = 32767
        Me.txtBridgeProxyDireccion.Name = "txtBridgeProxyDireccion"
        Me.txtBridgeProxyDireccion.Size = New System.Drawing.Size(99, 20)
        Me.txtBridgeProxyDireccion.TabIndex = 62
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(398, 220)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(114, 13)
        Me.Label15.TabIndex = 61
        Me.Label15.Text = "Dirección Bridge Proxy"
        '
        'txtBridgeProxyPuerto
        '
        Me.txtBridgeProxyPuerto.Location = New System.Drawing.Point(546, 249)
        Me.txtBridgeProxyPuerto.Maximum = New Decimal(New Integer() {65534, 0, 0, 0})
        Me.txtBridgeProxyPuerto.Name = "txtBridgeProxyPuerto"
        Me.txtBridgeProxyPuerto.Size = New System.Drawing.Size(72, 20)
        Me.txtBridgeProxyPuerto.TabIndex = 64
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(441, 253)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(100, 13)
        Me.Label16.TabIndex = 63
        Me.Label16.Text = "Puerto Bridge Proxy"
        '
        'chkModoInactivo
        '
        Me.chkModoInactivo.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkModoInactivo.Location = New System.Drawing.Point(422, 378)
        Me.chkModoInactivo.Margin = New System.Windows.Forms.Padding(2)
        Me.chkModoInactivo.Name = "chkModoInactivo"
        Me.chkModoInactivo.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkModoInactivo.Size = New System.Drawing.Size(196, 20)
        Me.chkModoInactivo.TabIndex = 65
        Me.chkModoInactivo.Text = "Modo inactivo"
        Me.chkModoInactivo.UseVisualStyleBackColor = True
        '
        'chkUsaApiJava
        '
        Me.chkUsaApiJava.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkUsaApiJava.Location = New System.Drawing.Point(422, 402)
        Me.chkUsaApiJava.Margin = New System.Windows.Forms.Padding(2)
        Me.chkUsaApiJava.Name = "chkUsaApiJava"
        Me.chkUsaApiJava.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkUsaApiJava.Size = New System.Drawing.Size(196, 20)
        Me.chkUsaApiJava.TabIndex = 66
        Me.chkUsaApiJava.Text = "Usa API Java"
        Me.chkUsaApiJava.UseVisualStyleBackColor = True
        '
        'txtPuertoApiJava
        '
        Me.txtPuertoApiJava.Location = New System.Drawing.Point(546, 426)
        Me.txtPuertoApiJava.Margin = New System.Windows.Forms.Padding(2)
        Me.txtPuertoApiJava.MaxLength = 32767
        Me.txtPuertoApiJava.Name = "txtPuertoApiJava"
        Me.txtPuertoApiJava.Size = New System.Drawing.Size(72, 20)
        Me.txtPuertoApiJava.TabIndex = 68
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(457, 433)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(84, 13)
        Me.Label14.TabIndex = 67
        Me.Label14.Text = "Puerto API Java"
        '
        'frmConfiguracionGeneral
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(621, 512)
        Me.Controls.Add(Me.txtPuertoApiJava)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.chkUsaApiJava)
        Me.Controls.Add(Me.txtTOConexionSwitch)
        Me.Controls.Add(Me.cmbModoAplicarActualizacion)
        Me.Controls.Add(Me.chkModoInactivo)
        Me.Controls.Add(Me.txtBridgeProxyPuerto)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.txtBridgeProxyDireccion)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.chkModoRecuperacion)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.txtHoraAplicarActualizacion)
        Me.Controls.Add(Me.txtMilisegReencuestaBridge)
        Me.Controls.Add(Me.txtPuertoBridge)
        Me.Controls.Add(Me.txtPuertoImpresion)
        Me.Controls.Add(Me.txtLauncherDemora)
        Me.Controls.Add(Me.txtTOConexionPOS)
        Me.Controls.Add(Me.chkTrazaEncendida)
        Me.Controls.Add(Me.txtDirectorioDescarga)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.txtLauncherNombrePrograma)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtBridgeNombrePrograma)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.chkBridgeProxy)
        Me.Controls.Add(Me.chkBridgeModoImpresion)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtUrlConfirmacionActualizacion)
        Me.Controls.Add(Me.txtUrlDescargarActualizacion)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtUrlBuscarActualizacion)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.LblCantidadCopias)
        Me.Controls.Add(Me.cmbTipoEncriptacionSwitch)
        Me.Controls.Add(Me.btnGuardar)
        Me.Controls.Add(Me.lblImpresoraParaStandAlone)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.Label7)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfiguracionGeneral"
        Me.Text = "DorleNix Bridge - Configuración"
        CType(Me.txtTOConexionSwitch, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtTOConexionPOS, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtLauncherDemora, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPuertoImpresion, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPuertoBridge, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtMilisegReencuestaBridge, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtBridgeProxyPuerto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtUrlBuscarActualizacion As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtTOConexionSwitch As System.Windows.Forms.NumericUpDown
    Friend WithEvents LblCantidadCopias As System.Windows.Forms.Label
    Friend WithEvents cmbTipoEncriptacionSwitch As System.Windows.Forms.ComboBox
    Friend WithEvents cmbModoAplicarActualizacion As System.Windows.Forms.ComboBox
    Friend WithEvents btnGuardar As System.Windows.Forms.Button
    Friend WithEvents lblImpresoraParaStandAlone As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtUrlDescargarActualizacion As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtUrlConfirmacionActualizacion As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents chkBridgeModoImpresion As System.Windows.Forms.CheckBox
    Friend WithEvents chkBridgeProxy As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtBridgeNombrePrograma As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtLauncherNombrePrograma As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtDirectorioDescarga As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents chkTrazaEncendida As System.Windows.Forms.CheckBox
    Friend WithEvents txtTOConexionPOS As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtLauncherDemora As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtPuertoImpresion As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtPuertoBridge As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtMilisegReencuestaBridge As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtHoraAplicarActualizacion As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents chkModoRecuperacion As System.Windows.Forms.CheckBox
    Friend WithEvents btnCancelar As System.Windows.Forms.Button
    Friend WithEvents txtBridgeProxyDireccion As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents txtBridgeProxyPuerto As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents chkModoInactivo As System.Windows.Forms.CheckBox
    Friend WithEvents chkUsaApiJava As System.Windows.Forms.CheckBox
    Friend WithEvents txtPuertoApiJava As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
End Class
