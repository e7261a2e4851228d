''' <summary>
''' A settings window that shows the stored configuration, lets the user edit it and writes it back.
''' On load, CargarConfiguracion copies every value from Configuracion into text boxes, check boxes
''' and two combo boxes, with millisecond values shown as seconds. Saving runs GuardarConfiguracion,
''' which writes each control back through the matching Configuracion setter. It then calls
''' Reiniciar, which starts the launcher program and exits the application. The combo boxes hold
''' instances of the two private classes, and saving casts the selected item back to read its
''' numeric code.
''' </summary>
Public Class frmConfiguracionGeneral

    ''' <summary>
    ''' Pairs the integer stored for the switch encryption setting with the label shown in the combo
    ''' box.
    ''' </summary>
    Private Class TipoEncriptacionSwitch
        Public Property TipoEncriptacion As Integer
        Public Property Descripcion As String
    End Class

    ''' <summary>
    ''' Pairs the integer stored for the update-apply mode with the label shown in the combo box.
    ''' </summary>
    Private Class ModoAplicarActualizacion
        Public Property Modo As Integer
        Public Property Descripcion As String
    End Class

    Public Sub CargarConfiguracion()
        txtBridgeNombrePrograma.Text = Configuracion.ObtenerBridgePrograma()
        txtBridgeProxyDireccion.Text = Configuracion.ObtenerDireccionProxy
        txtBridgeProxyPuerto.Text = Configuracion.ObtenerPuertoProxy
        txtDirectorioDescarga.Text = Configuracion.ObtenerDirectorioDescarga
        txtHoraAplicarActualizacion.Text = Configuracion.ObtenerHoraAplicarActualizacion
        ' Stored milliseconds are divided by 1000 so the field shows seconds, e.g. 1500 ms appears
        ' as 1.5; GuardarConfiguracion multiplies back.
        txtLauncherDemora.Text = Configuracion.ObtenerMiliSegundosLauncherDelay / 1000
        txtLauncherNombrePrograma.Text = Configuracion.ObtenerLauncherPrograma
        txtMilisegReencuestaBridge.Text = Configuracion.ObtenerMiliSegundosReEncuesta / 1000
        txtPuertoBridge.Text = Configuracion.ObtenerPuertoBridgeUSB
        txtPuertoImpresion.Text = Configuracion.ObtenerPuertoImpresion
        txtTOConexionPOS.Text = Configuracion.ObtenerSegsTimeoutCnxPOS
        txtTOConexionSwitch.Text = Configuracion.ObtenerSegsTimeoutCnxSwitch
        txtUrlBuscarActualizacion.Text = Configuracion.ObtenerUrlServicioComprobacion
        txtUrlConfirmacionActualizacion.Text = Configuracion.ObtenerUrlServicioConfirmacion
        txtUrlDescargarActualizacion.Text = Configuracion.ObtenerUrlServicioDescarga
        chkBridgeModoImpresion.Checked = Configuracion.ObtenerBridgeImpresion
        chkBridgeProxy.Checked = Configuracion.ObtenerUtilizaProxy()
        chkModoInactivo.Checked = Configuracion.ObtenerModoInactivo
        chkModoRecuperacion.Checked = Configuracion.ObtenerModoRecuperacionAnteErrores()
        chkTrazaEncendida.Checked = Configuracion.ObtenerTrazaEncendida
        chkUsaApiJava.Checked = Configuracion.ObtenerUsaApiJava()
        txtPuertoApiJava.Text = Configuracion.ObtenerPuertoApiJava()
        ' The combos must be filled here, because GuardarConfiguracion reads their selected items
        ' and has nothing to read if this step is skipped.
        CargarCombos()
        ' Assigning False to a box that is already unchecked raises no CheckedChanged, so the
        ' handler would not disable the proxy fields; this block disables them directly.
        If Not (chkBridgeProxy.Checked) Then
            txtBridgeProxyDireccion.Enabled = False
            txtBridgeProxyPuerto.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Text fields are passed to the setters as typed. Only the two delay fields are parsed here,
    ''' and each setter also receives an empty string as its second argument.
    ''' </summary>
    Public Sub GuardarConfiguracion()
        Configuracion.GuardarBridgePrograma(txtBridgeNombrePrograma.Text, "")
        Configuracion.GuardarDireccionBridgeProxy(txtBridgeProxyDireccion.Text, "")
        Configuracion.GuardarPuertoBridgeProxy(txtBridgeProxyPuerto.Text, "")
        Configuracion.GuardarDirectorioDescarga(txtDirectorioDescarga.Text, "")
        Configuracion.GuardarHoraAplicarActualizacion(txtHoraAplicarActualizacion.Text, "")
        ' Seconds go back to milliseconds, e.g. 5 becomes 5000 and the 0.5 loaded from 500 ms
        ' becomes 500 again. Text that is not a number, or anything above 2147483 seconds, throws
        ' into BtnGuardar_Click.
        Configuracion.GuardarMiliSegundosLauncherDelay(CInt(Decimal.Parse(txtLauncherDemora.Text) * 1000), "")
        Configuracion.GuardarLauncherPrograma(txtLauncherNombrePrograma.Text, "")
        Configuracion.GuardarMiliSegundosReEncuesta(CInt(Decimal.Parse(txtMilisegReencuestaBridge.Text) * 1000), "")
        Configuracion.GuardarPuertoBridgeUSB(txtPuertoBridge.Text, "")
        Configuracion.GuardarPuertoImpresion(txtPuertoImpresion.Text, "")
        Configuracion.GuardarSegsTimeoutCnxPOS(txtTOConexionPOS.Text, "")
        Configuracion.GuardarSegsTimeoutCnxSwitch(txtTOConexionSwitch.Text, "")
        Configuracion.GuardarUrlServicioComprobacion(txtUrlBuscarActualizacion.Text, "")
        Configuracion.GuardarURLServicioConfirmacion(txtUrlConfirmacionActualizacion.Text, "")
        Configuracion.GuardarUrlServicioDescarga(txtUrlDescargarActualizacion.Text, "")
        Configuracion.GuardarBridgeImpresion(chkBridgeModoImpresion.Checked, "")
        Configuracion.GuardarUtilizaProxy(chkBridgeProxy.Checked, "")
        Configuracion.GuardarModoInactivo(chkModoInactivo.Checked, "")
        Configuracion.GuardarModoRecuperacionAnteErrores(chkModoRecuperacion.Checked, "")
        Configuracion.GuardarTrazaEncendida(chkTrazaEncendida.Checked, "")
        ' If the stored code matched no combo entry, nothing is selected and SelectedItem is
        ' Nothing. Reading its property below then throws, after the settings above have already
        ' been written.
        Dim objTipoEncriptacion As TipoEncriptacionSwitch = CType(cmbTipoEncriptacionSwitch.SelectedItem, TipoEncriptacionSwitch)
        Dim objModoAplicar As ModoAplicarActualizacion = CType(cmbModoAplicarActualizacion.SelectedItem, ModoAplicarActualizacion)
        Configuracion.GuardarTipoEncriptacionSwitch(objTipoEncriptacion.TipoEncriptacion, "")
        Configuracion.GuardarModoAplicarActualizacion(objModoAplicar.Modo, "")
        Configuracion.GuardarUsaApiJava(chkUsaApiJava.Checked, "")
        Configuracion.GuardarPuertoApiJava(txtPuertoApiJava.Text, "")
    End Sub

    ''' <summary>
    ''' Rebuilds both fixed lists and selects the entry whose code equals the stored value, e.g. a
    ''' stored 3 selects TLSv1. Clearing the list first keeps repeated calls from adding duplicates.
    ''' </summary>
    Private Sub CargarCombos()
        cmbTipoEncriptacionSwitch.Items.Clear()
        cmbTipoEncriptacionSwitch.ValueMember = "TipoEncriptacion"
        cmbTipoEncriptacionSwitch.DisplayMember = "Descripcion"
        Dim tipoEncriptacion As Integer = Configuracion.ObtenerTipoEncriptacionSwitch()

        Dim objTextoPlano As New TipoEncriptacionSwitch() With {.TipoEncriptacion = 0, .Descripcion = "TextoPlano"}
        Dim objSSLv2 As New TipoEncriptacionSwitch() With {.TipoEncriptacion = 1, .Descripcion = "SSLv2"}
        Dim objSSLv3 As New TipoEncriptacionSwitch() With {.TipoEncriptacion = 2, .Descripcion = "SSLv3"}
        Dim objTLSv1 As New TipoEncriptacionSwitch() With {.TipoEncriptacion = 3, .Descripcion = "TLSv1"}
        Dim objTLSv11 As New TipoEncriptacionSwitch() With {.TipoEncriptacion = 4, .Descripcion = "TLSv11"}
        Dim objTLSv12 As New TipoEncriptacionSwitch() With {.TipoEncriptacion = 5, .Descripcion = "TLSv12"}

        cmbTipoEncriptacionSwitch.Items.Add(objTextoPlano)
        cmbTipoEncriptacionSwitch.Items.Add(objSSLv2)
        cmbTipoEncriptacionSwitch.Items.Add(objSSLv3)
        cmbTipoEncriptacionSwitch.Items.Add(objTLSv1)
        cmbTipoEncriptacionSwitch.Items.Add(objTLSv11)
        cmbTipoEncriptacionSwitch.Items.Add(objTLSv12)

        ' Each assignment uses the same instance that was added to Items, so the combo finds it. A
        ' stored value outside 0 to 5 matches none of these tests and leaves the combo with no
        ' selection.
        If (tipoEncriptacion = objTextoPlano.TipoEncriptacion) Then
            cmbTipoEncriptacionSwitch.SelectedItem = objTextoPlano
        End If

        If (tipoEncriptacion = objSSLv2.TipoEncriptacion) Then
            cmbTipoEncriptacionSwitch.SelectedItem = objSSLv2
        End If

        If (tipoEncriptacion = objSSLv3.TipoEncriptacion) Then
            cmbTipoEncriptacionSwitch.SelectedItem = objSSLv3
        End If

        If (tipoEncriptacion = objTLSv1.TipoEncriptacion) Then
            cmbTipoEncriptacionSwitch.SelectedItem = objTLSv1
        End If

        If (tipoEncriptacion = objTLSv11.TipoEncriptacion) Then
            cmbTipoEncriptacionSwitch.SelectedItem = objTLSv11
        End If

        If (tipoEncriptacion = objTLSv12.TipoEncriptacion) Then
            cmbTipoEncriptacionSwitch.SelectedItem = objTLSv12
        End If

        cmbModoAplicarActualizacion.Items.Clear()
        cmbModoAplicarActualizacion.ValueMember = "Modo"
        cmbModoAplicarActualizacion.DisplayMember = "Descripcion"
        Dim modoAplicarActualizacion As Integer = Configuracion.ObtenerModoAplicarActualizacion()

        ' Code 0 means silent application and 1 means the user confirms. Any other stored value
        ' leaves this combo unselected.
        Dim modoSilencioso As New ModoAplicarActualizacion() With {.Modo = 0, .Descripcion = "Silenciosa"}
        Dim modoConfirmacionUsuario As New ModoAplicarActualizacion() With {.Modo = 1, .Descripcion = "Confirmación usuario"}

        cmbModoAplicarActualizacion.Items.Add(modoSilencioso)
        cmbModoAplicarActualizacion.Items.Add(modoConfirmacionUsuario)

        If (modoAplicarActualizacion = modoSilencioso.Modo) Then
            cmbModoAplicarActualizacion.SelectedItem = modoSilencioso
        End If

        If (modoAplicarActualizacion = modoConfirmacionUsuario.Modo) Then
            cmbModoAplicarActualizacion.SelectedItem = modoConfirmacionUsuario
        End If
    End Sub

    ''' <summary>
    ''' Closes without calling GuardarConfiguracion, so edits made in the window are discarded.
    ''' </summary>
    Private Sub BtnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        Close()
    End Sub

    ''' <summary>
    ''' Settings are saved one at a time, so an exception partway leaves the earlier ones written.
    ''' Any failure is shown to the user and closes the window without a restart.
    ''' </summary>
    Private Sub BtnGuardar_Click(sender As Object, e As EventArgs) Handles btnGuardar.Click
        Try
            GuardarConfiguracion()
            ' The restart runs only after the user dismisses this message.
            MsgBox("¡Configuración guardada correctamente!" + vbCrLf + "Es necesario reiniciar para aplicar cambios.", MsgBoxStyle.Information)
            Reiniciar()
        Catch ex As Exception
            MsgBox("No se pudo guardar la configuración o reiniciar:" + vbCrLf + ex.Message, MsgBoxStyle.Critical)
            Close()
        End Try
    End Sub

    Private Sub FrmConfiguracionGeneral_Load(sender As Object, e As EventArgs) Handles Me.Load
        CargarConfiguracion()
    End Sub

    ''' <summary>
    ''' Keeps the proxy address and port editable only while the proxy box is checked; their
    ''' contents are still saved either way.
    ''' </summary>
    Private Sub ChkBridgeProxy_CheckedChanged(sender As Object, e As EventArgs) Handles chkBridgeProxy.CheckedChanged
        If chkBridgeProxy.Checked Then
            txtBridgeProxyDireccion.Enabled = True
            txtBridgeProxyPuerto.Enabled = True
        Else
            txtBridgeProxyDireccion.Enabled = False
            txtBridgeProxyPuerto.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Reads the launcher name and delay back from Configuracion after saving, so the values just
    ''' written are the ones used. For example, a saved delay of 5000 ms starts the launcher .exe
    ''' with the argument "5000". If Start throws, Application.Exit is not reached and the exception
    ''' goes to BtnGuardar_Click.
    ''' </summary>
    Private Sub Reiniciar()
        Dim newProcess As New Process()
        newProcess.StartInfo.FileName = Configuracion.ObtenerLauncherPrograma() + ".exe"
        newProcess.StartInfo.Arguments = Configuracion.ObtenerMiliSegundosLauncherDelay()
        ' With UseShellExecute set to True the shell starts the file, and the CreateNoWindow
        ' setting below has no effect.
        newProcess.StartInfo.UseShellExecute = True
        newProcess.StartInfo.RedirectStandardOutput = False
        newProcess.StartInfo.CreateNoWindow = True
        newProcess.Start()
        ' Exits the current application once the launcher process has been started.
        Application.Exit()
    End Sub

End Class
