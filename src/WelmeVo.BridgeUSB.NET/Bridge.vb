' Hosts the bridge process. It builds the USB bridge and printing objects from Configuracion and
' serves each on a listening port, with an optional TCP wrapper; it then starts the update thread
' and, when run with a GUI, a tray icon with menus. Order matters: Iniciar creates the business
' objects before ConstruirConexiones casts and registers them, and the update thread must exist
' before POS events write device identifiers into it. A port of 0 in configuration means a
' user-scope environment variable supplies it, created once from a free loopback port. Events from
' the bridge, printer, POS controller and update thread come back here to refresh the tray, save
' settings and ask about updates.
Imports WelmeVo.BridgeUSB.NET.BridgeUSB
Imports WelmeVo.BridgeUSB.NET.TCPWrapper
Imports WelmeVo.BridgeUSB.NET.Interface.IBridgeUSB
Imports WelmeVo.BridgeUSB.NET.Interface.IImpresion
Imports WelmeVo.BridgeUSB.NET.Impresion
Imports WelmeVo.BridgeUSB.NET.Actualizacion
Imports System.Environment
Imports System.IO  'Se reemplaza Diagnostics por IO
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports log4net

Class Bridge
    ''' <summary>
    ''' Logger keyed on the declaring type, so entries from this class carry the Bridge name.
    ''' </summary>
    Private Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType)

    ''' <summary>
    ''' Names of the user-scope environment variables that remember the automatically chosen ports
    ''' when configuration holds 0, so the same port is reused across runs.
    ''' </summary>
    Private Const NOMBRE_VARIABLE_ENTORNO_PUERTO_BRIDGE As String = "T4_PUERTO_BRIDGE"
    Private Const NOMBRE_VARIABLE_ENTORNO_PUERTO_IMPRESION As String = "T4_PUERTO_IMPRESION"
    Private listaPosNuevo As New List(Of Notification)
    ''' <summary>
    ''' Offsets for the notification window; it is placed 20 units below the top of the work area
    ''' and 340 units left of its right edge.
    ''' </summary>
    Private Const topOffset As Double = 20
    Private Const leftOffset As Double = 340
    Private Notificaciones As frmNuevoPinPad
    Private Const MENSAJE_POS_CONECTADO As String = "TransAct POS - Conectado: "
    Private Const MENSAJE_POS_NO_CONECTADO As String = "TransAct POS - No hay POS conectado"
    Private Const MENSAJE_BRIDGE_IMPRESION As String = "TransAct POS - Impresion"
    Private Const MENSAJE_BRIDGE_DESACTIVADO As String = "TransAct POS - Bridge Desactivado"
    ''' <summary>
    ''' Both listener holders are singletons taken at construction, so DetenerServicio and
    ''' ForzarCierre stop the same instances that were started.
    ''' </summary>
    Private CnxBrigeUSB As CnxRemotingBridgeUSB = CnxRemotingBridgeUSB.GetInstance
    Private CnxImpresion As CnxRemotingImpresion = CnxRemotingImpresion.GetInstance
    Private WithEvents ObjBridge As IBridgeUSB
    Private WithEvents ObjImpresion As IImpresion
    Private WithEvents ObjPosController As POSController
    Private WithEvents Tray As NotifyIcon
    Private WithEvents MainMenu As ContextMenuStrip
    Private WithEvents mnuConfigImpresoras As ToolStripMenuItem
    Private WithEvents mnuConfigPuertos As ToolStripMenuItem
    Private WithEvents mnuVerConexiones As ToolStripMenuItem
    Private WithEvents mnuSalir As ToolStripMenuItem
    Private WithEvents mnuConfigGeneral As ToolStripMenuItem
    Private WithEvents frmConexiones As frmEstadoConexiones
    Private WithEvents frmConfigImpresora As frmConfiguracionImpresora
    Private WithEvents frmConfigPuertos As frmConfiguracionPuertos
    Private WithEvents actualizacion As HiloActualizacion = Nothing
    Private WithEvents frmConfigGeneral As frmConfiguracionGeneral
    ''' <summary>
    ''' Set while an update prompt is open, so a second update event that arrives during the dialog
    ''' is ignored instead of opening another prompt.
    ''' </summary>
    Private controlLockEncuestaUsuario As Boolean = False

    'Se incorpora wrapper api java
    Private ObjBridgeWrapperTCP As TCPBridgeWrapper = Nothing

    ''' <summary>
    ''' Builds the tray icon and its context menu. This must run before ActualizarTrayIcon or
    ''' MostrarTrayIcon touch Tray, which is why only IniciarConGUI calls it.
    ''' </summary>
    Private Sub InicializarGUI()
        Application.EnableVisualStyles()

        Me.MainMenu = New ContextMenuStrip
        Me.Notificaciones = New frmNuevoPinPad
        Me.Tray = New NotifyIcon
        Me.mnuVerConexiones = New ToolStripMenuItem("Ver Conexiones")
        Me.mnuConfigImpresoras = New ToolStripMenuItem("Configurar Impresora")
        Me.mnuConfigPuertos = New ToolStripMenuItem("Configurar Puertos")
        Me.mnuConfigGeneral = New ToolStripMenuItem("Configurar Bridge")
        Me.mnuSalir = New ToolStripMenuItem("Salir")

        Me.MainMenu.Items.AddRange(New ToolStripItem() {Me.mnuVerConexiones, Me.mnuConfigImpresoras, Me.mnuConfigPuertos, Me.mnuConfigGeneral, Me.mnuSalir})

        Me.Tray.ContextMenuStrip = Me.MainMenu
        ' Sets an initial icon and text before any POS connects; with ObjBridge still Nothing the
        ' count stays 0, so the no-POS branches choose the icon.
        ActualizarTrayIcon()

        ' Anchors the notification form to the top-right of the work area. For example, with a
        ' work area at Left 0 and Width 1920, Left becomes 0 + 1920 - 340 = 1580.
        Me.Notificaciones.Top = System.Windows.SystemParameters.WorkArea.Top + topOffset
        Me.Notificaciones.Left = System.Windows.SystemParameters.WorkArea.Left + System.Windows.SystemParameters.WorkArea.Width - leftOffset
    End Sub

    ''' <summary>
    ''' The bridge listener is started before the printing listener; if the first throws, the second
    ''' is never attempted.
    ''' </summary>
    Private Sub ConstruirConexiones()
        Me.ConstruirCnxBridge(True)
        Me.ConstruirCnxImpresion(True)
    End Sub

    ''' <summary>
    ''' Starts the bridge listener. Reintentar allows exactly one retry, and only when the port was
    ''' chosen automatically.
    ''' </summary>
    Private Sub ConstruirCnxBridge(ByVal Reintentar As Boolean)
        Dim UsandoPuertoPorDefecto As Boolean = False

        Try
            Dim Puerto As Integer = Configuracion.ObtenerPuertoBridgeUSB()

            ' A configured port of 0 means "automatic": the port is read from, or created in, the
            ' user environment variable.
            If Puerto = 0 Then
                UsandoPuertoPorDefecto = True
                Puerto = CargarOCrearPuertoTCP(NOMBRE_VARIABLE_ENTORNO_PUERTO_BRIDGE)
            End If
            Me.ObjBridge.PuertoBridge = Puerto
            Me.CnxBrigeUSB.SetPuerto(Puerto)
            ' The cast requires ObjBridge to be the BridgeUSBImp created in ConstruirNegocio; any
            ' other IBridgeUSB implementation would fail here.
            Me.CnxBrigeUSB.SetBridgeUSBInstance(CType(Me.ObjBridge, BridgeUSBImp))
            Me.CnxBrigeUSB.Iniciar()
        Catch ex As System.Net.Sockets.SocketException
            log.Error("ERROR INICIANDO PUERTO EN ESCUCHA", ex)

            ' An automatic port may have been taken by another program since it was stored. The
            ' variable is reset to "0" so the retry picks a fresh free port; a port fixed in
            ' configuration is rethrown unchanged.
            If UsandoPuertoPorDefecto Then
                SetEnvironmentVariable(NOMBRE_VARIABLE_ENTORNO_PUERTO_BRIDGE, "0", EnvironmentVariableTarget.User)
                ' Stops the partially started listener so the retry starts from a clean state.
                Me.CnxBrigeUSB.Detener()

                ' The first call passes True and the recursive call passes False, so a second
                ' socket failure is rethrown instead of retrying again.
                If Reintentar Then
                    Me.ConstruirCnxBridge(False)
                Else
                    Throw ex
                End If
            Else
                Throw ex
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same port selection and single retry as ConstruirCnxBridge, but for the printing listener.
    ''' The printer settings are pushed to ObjImpresion before it is registered and started.
    ''' </summary>
    Private Sub ConstruirCnxImpresion(ByVal Reintentar As Boolean)
        Dim UsandoPuertoPorDefecto As Boolean = False

        Try
            Dim Puerto As Integer = Configuracion.ObtenerPuertoImpresion()

            If Puerto = 0 Then
                UsandoPuertoPorDefecto = True
                Puerto = CargarOCrearPuertoTCP(NOMBRE_VARIABLE_ENTORNO_PUERTO_IMPRESION)
            End If

            Me.ObjImpresion.PuertoImpresion = Puerto
            Me.ObjImpresion.ImpresoraPorDefecto = Configuracion.ObtenerImpresoraPorDefecto
            Me.ObjImpresion.MargenIzquierdo = Configuracion.ObtenerMargenIzquierdoImpresora
            Me.ObjImpresion.ComandoDeCorte = Configuracion.ObtenerComandoDeCorteImpresora
            Me.ObjImpresion.SaltoDeLinea = Configuracion.ObtenerSaltoDeLineaImpresora()
            Me.CnxImpresion.SetPuerto(Puerto)
            ' The cast requires ObjImpresion to be the ImpresionImp built in ConstruirNegocio.
            Me.CnxImpresion.SetImpresionBridgeInstance(CType(Me.ObjImpresion, ImpresionImp))
            Me.CnxImpresion.Iniciar()
        Catch ex As System.Net.Sockets.SocketException
            If UsandoPuertoPorDefecto Then
                SetEnvironmentVariable(NOMBRE_VARIABLE_ENTORNO_PUERTO_IMPRESION, "0", EnvironmentVariableTarget.User)
                Me.CnxImpresion.Detener()

                If Reintentar Then
                    Me.ConstruirCnxImpresion(False)
                Else
                    Throw ex
                End If

            Else
                Throw ex
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the port stored in the user environment variable. An unset or "0" value converts to
    ''' 0, so a new free port is chosen and saved for later runs.
    ''' </summary>
    Private Function CargarOCrearPuertoTCP(NombreVariable As String) As Integer
        Dim Puerto As Integer = CInt(GetEnvironmentVariable(NombreVariable, EnvironmentVariableTarget.User))

        If Puerto = 0 Then
            Puerto = ObtenerPuertoTCPLibre()
            SetEnvironmentVariable(NombreVariable, CStr(Puerto), EnvironmentVariableTarget.User)
        End If

        Return Puerto
    End Function

    ''' <summary>
    ''' Binding to port 0 lets the operating system assign a free loopback port, which is read and
    ''' then released. The port is only known to be free at that moment, which is why the callers
    ''' retry once on a SocketException.
    ''' </summary>
    Private Function ObtenerPuertoTCPLibre() As Integer
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim Puerto As Integer = CType(listener.LocalEndpoint, System.Net.IPEndPoint).Port
        listener.Stop()
        Return Puerto
    End Function

    ''' <summary>
    ''' Creates the printing and bridge objects and gives the bridge its full configuration
    ''' snapshot. A later printer change reaches the bridge only through FinalizarConfig.
    ''' </summary>
    Private Sub ConstruirNegocio()
        Me.ObjImpresion = New ImpresionImp
        Me.ObjBridge = New BridgeUSBImp
        Me.ObjBridge.SetearConfiguracion(Configuracion.ObtenerTipoEncriptacionSwitch,
                                         Configuracion.ObtenerSegsTimeoutCnxSwitch(),
                                         Configuracion.ObtenerSegsTimeoutCnxPOS(),
                                         Configuracion.ObtenerListaPuertosPOSParaBroadcast,
                                         Configuracion.ObtenerListaNombresDispositivo(),
                                         Configuracion.ObtenerImpresoraPorDefecto,
                                         Configuracion.ObtenerTipoImpresoraPorDefecto,
                                         Configuracion.ObtenerCantidadDeCopiasPorDefecto,
                                         Configuracion.ObtenerMargenIzquierdoImpresora,
                                         Configuracion.ObtenerComandoDeCorteImpresora,
                                         Configuracion.ObtenerSaltoDeLineaImpresora,
                                         Configuracion.ObtenerTrazaEncendida,
                                         Me.ObtenerVersionActual(),
                                         Configuracion.ObtenerTipoActualizacion <> 0,
                                         Configuracion.ObtenerModoInactivo,
                                         Configuracion.ObtenerModoRecuperacionAnteErrores)
    End Sub

    Private Function ObtenerVersionActual() As String
        Dim strVersion As String = Windows.Forms.Application.ProductVersion

        If Not String.IsNullOrEmpty(strVersion) Then
            ' Commas are normalized to dots so versions written as "3,1,15,7" split the same way.
            strVersion = strVersion.Replace(",", ".")
        End If

        Dim arrVersion As String() = strVersion.Split(CChar("."))
        Dim strNuevoID As String = "000000"

        If arrVersion.Length = 4 Then
            strNuevoID = _
                arrVersion(1).Trim.PadLeft(2, "0"c) & _
                arrVersion(2).Trim.PadLeft(2, "0"c) & _
                arrVersion(3).Trim.PadLeft(2, "0"c)
        End If

        Return strNuevoID
    End Function

    Public Sub IniciarServicio()
        Me.Iniciar()
    End Sub

    ''' <summary>
    ''' Stops only the two listeners; the bridge, wrapper and update thread are left as they are.
    ''' </summary>
    Public Sub DetenerServicio()
        Me.CnxBrigeUSB.Detener()
        Me.CnxImpresion.Detener()
    End Sub

    ''' <summary>
    ''' GUI entry point. ShowDialog blocks until the main form closes, and that form's evtCerrandose
    ''' is wired to ForzarCierre, which ends the process.
    ''' </summary>
    Public Sub IniciarConGUI()
        Me.InicializarGUI()
        Me.Iniciar()
        Me.MostrarTrayIcon(True)

        Dim frm As New frmPrincipal
        AddHandler frm.evtCerrandose, New frmPrincipal.evtCerrandoseEventHandler(AddressOf ForzarCierre)
        frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Order is required: business objects exist before the listeners register them, and
    ''' actualizacion exists before any PosConectado handler writes into it.
    ''' </summary>
    Private Sub Iniciar()

        Me.ObjPosController = POSController.GetInstance()
        Me.ConstruirNegocio()
        Me.ConstruirConexiones()
        Me.ObjBridge.Iniciar()
        Me.IniciarAutoActualizacion()

        If Configuracion.ObtenerUtilizaProxy Then
            Me.ObjBridge.IniciarCnxConProxy(Configuracion.ObtenerDireccionProxy(), Configuracion.ObtenerPuertoProxy)
        End If

        ' In inactive mode everything still starts, but the POS controller is stopped right away;
        ' ActivarBridge restarts it later.
        If Configuracion.ObtenerModoInactivo() Then
            Me.ObjPosController.Detener()
        End If

        'Se incorpora wrapper api java
        Me.IniciarWrapperTCP()

    End Sub

    ''' <summary>
    ''' The wrapper is only created when the Java API option is on. It shares the same bridge and
    ''' printing objects as the listeners.
    ''' </summary>
    Private Sub IniciarWrapperTCP()
        If Configuracion.ObtenerUsaApiJava() Then
            Dim Puerto As Integer = Configuracion.ObtenerPuertoApiJava
            Me.ObjBridgeWrapperTCP = TCPBridgeWrapper.GetInstance()
            Me.ObjBridgeWrapperTCP.Inicializar(Puerto, Me.ObjBridge, Me.ObjImpresion)
            Me.ObjBridgeWrapperTCP.Iniciar()
        End If
    End Sub

    ''' <summary>
    ''' The wrapper field stays Nothing when the option is off, hence the check before stopping.
    ''' </summary>
    Private Sub DetenerWrapperTCP()
        If Not IsNothing(Me.ObjBridgeWrapperTCP) Then
            Me.ObjBridgeWrapperTCP.Detener()
        End If
    End Sub

    ''' <summary>
    ''' Full shutdown. It hides the tray icon, ends the update thread, stops the wrapper, the
    ''' listeners and the bridge, then kills the process. Any exception is swallowed so shutdown
    ''' never surfaces an error.
    ''' </summary>
    Public Sub ForzarCierre()
        Try
            ' The icon is hidden first because killing the process skips normal disposal, which
            ' would otherwise leave a stale icon in the tray.
            Me.MostrarTrayIcon(False)
            If Not IsNothing(Me.actualizacion) Then
                Me.actualizacion.Terminar()
            End If

            Me.DetenerWrapperTCP()
            Me.CnxBrigeUSB.Detener()
            Me.CnxImpresion.Detener()
            Me.ObjBridge.Detener()
            'Seguro que no cerro el form que muestra el PIN de coordinacion
            Try
                ' Closing the notification form may fail or it may already be closed; the inner
                ' Try keeps that from skipping the Kill below.
                Me.Notificaciones.Close()
            Catch
            End Try

            Process.GetCurrentProcess.Kill()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Menu exit asks for confirmation, ends the update thread and ends the message loop with
    ''' Application.Exit.
    ''' </summary>
    Private Sub Salir() Handles mnuSalir.Click
        If MsgBox("¿Seguro que desea cerrar la aplicación?" & vbCrLf & "Si lo hace no podrá utilizar el POS", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "TransAct") = MsgBoxResult.Yes Then
            If Not IsNothing(Me.actualizacion) Then
                Me.actualizacion.Terminar()
            End If
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Keeps a single status window. FinalizarForm sets the field back to Nothing on close, so the
    ''' next click creates a new window instead of activating a disposed one.
    ''' </summary>
    Private Sub MostrarMenu(sender As Object, e As EventArgs) Handles Tray.MouseDoubleClick, mnuVerConexiones.Click
        If IsNothing(Me.frmConexiones) Then
            Me.frmConexiones = New frmEstadoConexiones(Me.ObjBridge, Me.ObjImpresion, Me.ObtenerVersionActual())
            Me.frmConexiones.Show()
        Else
            Me.frmConexiones.Activate()
        End If
    End Sub

    Private Sub mnuConfig_Click(sender As Object, e As EventArgs) Handles mnuConfigImpresoras.Click
        If IsNothing(Me.frmConfigImpresora) Then
            Me.frmConfigImpresora = New frmConfiguracionImpresora
            Me.frmConfigImpresora.Show()
        Else
            Me.frmConfigImpresora.Activate()
        End If
    End Sub

    Private Sub mnuConfigPuertos_Click(sender As Object, e As EventArgs) Handles mnuConfigPuertos.Click
        ' This form has no FormClosed handler clearing the field, so IsDisposed is checked to
        ' recreate it after it has been closed.
        If IsNothing(Me.frmConfigPuertos) OrElse Me.frmConfigPuertos.IsDisposed Then
            Me.frmConfigPuertos = New frmConfiguracionPuertos
            Me.frmConfigPuertos.Show()

        Else
            Me.frmConfigPuertos.Activate()
        End If
    End Sub

    Private Sub mnuConfigGeneral_Click(sender As Object, e As EventArgs) Handles mnuConfigGeneral.Click
        If IsNothing(Me.frmConfigGeneral) Then
            Me.frmConfigGeneral = New frmConfiguracionGeneral
            Me.frmConfigGeneral.Show()
        Else
            Me.frmConfigGeneral.Activate()
        End If
    End Sub

    Private Sub FinalizarFormConfigGeneral() Handles frmConfigGeneral.FormClosed
        Me.frmConfigGeneral = Nothing
    End Sub

    Private Sub FinalizarForm() Handles frmConexiones.FormClosed
        Me.frmConexiones = Nothing
    End Sub

    ''' <summary>
    ''' After the printer window closes, the saved printer settings are re-read and copied to both
    ''' the printing object and the bridge, since each holds its own copy from startup.
    ''' </summary>
    Private Sub FinalizarConfig() Handles frmConfigImpresora.FormClosed
        Me.frmConfigImpresora = Nothing
        'Tomar cambios de impresora por defecto
        Me.ObjImpresion.ImpresoraPorDefecto = Configuracion.ObtenerImpresoraPorDefecto
        Me.ObjBridge.ImpresoraPorDefecto = Configuracion.ObtenerImpresoraPorDefecto

        Me.ObjImpresion.TipoImpresoraPorDefecto = Configuracion.ObtenerTipoImpresoraPorDefecto
        Me.ObjBridge.TipoImpresoraPorDefecto = Configuracion.ObtenerTipoImpresoraPorDefecto

        Me.ObjImpresion.CantidadCopiasPorDefecto = Configuracion.ObtenerCantidadDeCopiasPorDefecto
        Me.ObjBridge.CantidadCopiasPorDefecto = Configuracion.ObtenerCantidadDeCopiasPorDefecto

        Me.ObjImpresion.MargenIzquierdo = Configuracion.ObtenerMargenIzquierdoImpresora
        Me.ObjBridge.MargenIzquierdo = Configuracion.ObtenerMargenIzquierdoImpresora

        Me.ObjImpresion.SaltoDeLinea = Configuracion.ObtenerSaltoDeLineaImpresora
        Me.ObjBridge.SaltoDeLinea = Configuracion.ObtenerSaltoDeLineaImpresora

    End Sub

    ''' <summary>
    ''' Shows a connect notification (last argument False) and records the device's company, serial
    ''' and terminal on the update thread; actualizacion must already exist, as Iniciar guarantees.
    ''' </summary>
    Private Sub POSConectado(Emp As String, Trm As String, Modelo As String, NroSerie As String) Handles ObjBridge.PosConectado
        Me.Notificaciones.AgregarPOS(Emp, Trm, Modelo, NroSerie, False)
        Me.ActualizarTrayIcon()
        Me.actualizacion.DisEmpCod = Emp
        Me.actualizacion.DisNroSerie = NroSerie
        Me.actualizacion.DisTermCod = Trm
    End Sub

    ''' <summary>
    ''' Same as POSConectado but flagged as a disconnection, and the device identifiers on the
    ''' update thread are cleared.
    ''' </summary>
    Private Sub POSDesconectado(Emp As String, Trm As String, Modelo As String, NroSerie As String) Handles ObjBridge.POSDesconectado
        Me.Notificaciones.AgregarPOS(Emp, Trm, Modelo, NroSerie, True)
        Me.ActualizarTrayIcon()
        Me.actualizacion.DisEmpCod = String.Empty
        Me.actualizacion.DisNroSerie = String.Empty
        Me.actualizacion.DisTermCod = String.Empty
    End Sub

    ''' <summary>
    ''' Chooses the tray state in priority order: connected POS, then inactive mode, then print-only
    ''' use, otherwise no POS. It does nothing in non-interactive sessions, where no tray exists.
    ''' </summary>
    Private Sub ActualizarTrayIcon()
        Dim CantidadDePosConectados As Integer

        If UserInteractive Then
            If Not IsNothing(Me.ObjBridge) Then
                CantidadDePosConectados = Me.ObjBridge.ListaDePOSConectados().Rows.Count
            End If

            If CantidadDePosConectados > 0 Then
                Me.Tray.Icon = My.Resources.IconoBridgeOK
                Me.Tray.Text = MENSAJE_POS_CONECTADO & CantidadDePosConectados
                ' Any connected POS whose Empresa column is "-1" switches to the warning icon; the
                ' text still shows the total count.
                For Each fila In Me.ObjBridge.ListaDePOSConectados().Rows
                    If fila("Empresa") = "-1" Then
                        Me.Tray.Icon = My.Resources.IconoBridgeWRN
                        Exit For
                    End If
                Next
            Else
                If Configuracion.ObtenerModoInactivo() Then
                    Me.Tray.Icon = My.Resources.IconoBridgeWRN
                    Me.Tray.Text = MENSAJE_BRIDGE_DESACTIVADO
                Else
                    If Configuracion.ObtenerBridgeImpresion Then
                        Me.Tray.Icon = My.Resources.IconoBridgePRN
                        Me.Tray.Text = MENSAJE_BRIDGE_IMPRESION
                    Else
                        Me.Tray.Icon = My.Resources.IconoBridgeERR
                        Me.Tray.Text = MENSAJE_POS_NO_CONECTADO
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub MostrarTrayIcon(Mostrar As Boolean)
        If UserInteractive Then
            If Not IsNothing(Me.Tray) Then
                Me.Tray.Visible = Mostrar
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records that printing has been used, so that with no POS connected the tray shows the print
    ''' icon rather than the error icon.
    ''' </summary>
    Private Sub ObjImpresion_evtImprimiendo(NomImpresora As String) Handles ObjImpresion.evtImprimiendo
        Configuracion.GuardarBridgeImpresion(True, "")
        Me.ActualizarTrayIcon()
    End Sub

    ''' <summary>
    ''' Collects the update settings and starts the update thread. It runs in Iniciar before POS
    ''' events can arrive.
    ''' </summary>
    Private Sub IniciarAutoActualizacion()

        Dim UrlServicioComprobacion As String = Configuracion.ObtenerUrlServicioComprobacion()
        Dim UrlServicioDescarga As String = Configuracion.ObtenerUrlServicioDescarga()
        Dim MiliSegsReEncuesta As Integer = Configuracion.ObtenerMiliSegundosReEncuesta()
        Dim CarpetaDescarga As String = NombreCarpetaDescarga

        Dim NombreProgramaBridge As String = Configuracion.ObtenerBridgePrograma()
        Dim NombreProgramaLauncher As String = Configuracion.ObtenerLauncherPrograma()
        Dim MiliSegsDelayLauncher As Integer = Configuracion.ObtenerMiliSegundosLauncherDelay()
        Dim ModoAplicarActualizacion As Integer = Configuracion.ObtenerModoAplicarActualizacion
        Dim urlServicioConfirmacion As String = Configuracion.ObtenerUrlServicioConfirmacion


        Dim tipoActualizacion As Integer = Configuracion.ObtenerTipoActualizacion

        'Se agrega public key
        Dim ClavePublica As String = Application.StartupPath & Path.DirectorySeparatorChar & Configuracion.ObtenerPublicKey

        Me.actualizacion = New HiloActualizacion(
            Me.ObtenerVersionActual(),
            UrlServicioComprobacion,
            UrlServicioDescarga,
            MiliSegsReEncuesta,
            CarpetaDescarga,
            NombreProgramaBridge,
            NombreProgramaLauncher,
            MiliSegsDelayLauncher,
            ModoAplicarActualizacion,
            urlServicioConfirmacion,
            tipoActualizacion,
            ClavePublica
            )

        Me.actualizacion.Iniciar()
    End Sub

    ''' <summary>
    ''' Decides when a downloaded update is applied. When HoraEncontrada is True: mode 0 with a set
    ''' hour applies now, while mode 1, or mode 0 without an hour, asks the user. When it is False:
    ''' a set hour under mode 0 or 1 is scheduled, and mode 0 without an hour asks. Mode 1 without
    ''' an hour then sets nothing.
    ''' </summary>
    Private Sub DetectarActualizacionDescargada(HoraEncontrada As Boolean) Handles actualizacion.HayActualizacionDisponibleEventHandler
        If Not Me.controlLockEncuestaUsuario Then
            Dim ModoFijarHoraAplicarActualizacion As Integer = Configuracion.ObtenerModoAplicarActualizacion
            Dim HoraEscogidaParaAplicarActualizacion As String = Configuracion.ObtenerHoraAplicarActualizacion

            If HoraEncontrada Then
                If ModoFijarHoraAplicarActualizacion = 0 And HoraEscogidaParaAplicarActualizacion <> String.Empty Then  'Hay una hora para aplicar la actualizacion fijada por el coordinador del proyecto
                    Me.actualizacion.SetAplicarAhora(True)
                ElseIf ModoFijarHoraAplicarActualizacion = 1 Or (ModoFijarHoraAplicarActualizacion = 0 And HoraEscogidaParaAplicarActualizacion = String.Empty) Then  'Siempre debe encuestar al usuario
                    ' Prompts only when a user session exists; otherwise nothing is decided in
                    ' this event.
                    If Environment.UserInteractive Then
                        Me.controlLockEncuestaUsuario = True

                        ' An invisible TopMost owner form makes the message box appear above other
                        ' windows; it is disposed right after the answer.
                        Dim Dialog As New Form() With {.TopMost = True}
                        Dim respuesta As DialogResult = MessageBox.Show(Dialog, "Transact USB Bridge ha descargado actualizaciones disponibles." & vbCrLf & "¿Desea aplicarlas?", _
                                                                        "Actualización de Bridge", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
                        Dialog.Dispose()

                        If respuesta = Windows.Forms.DialogResult.OK Then
                            Me.actualizacion.SetAplicarAhora(True)
                        Else
                            ' Declining defers the update and starts the thread's repeated
                            ' user-prompt cycle.
                            Me.actualizacion.SetAplicarAhora(False)
                            Me.actualizacion.IniciarCicloEncuestaUsuario()
                        End If
                    End If
                End If
            Else
                ' VB evaluates And before Or, so this reads (mode 1 and hour set) or (mode 0 and
                ' hour set).
                If ModoFijarHoraAplicarActualizacion = 1 And HoraEscogidaParaAplicarActualizacion <> String.Empty Or ModoFijarHoraAplicarActualizacion = 0 And HoraEscogidaParaAplicarActualizacion <> String.Empty Then
                    'No hay actualizacion inmediata. Hay hora para aplicar la actualizacion. Esperar.
                    Me.actualizacion.SetHoraAplicarActualizacion(HoraEscogidaParaAplicarActualizacion)
                    Me.actualizacion.SetAplicarAhora(False)

                ElseIf ModoFijarHoraAplicarActualizacion = 0 And HoraEscogidaParaAplicarActualizacion = String.Empty Then
                    If Environment.UserInteractive Then
                        Me.controlLockEncuestaUsuario = True

                        Dim Dialog As New Form() With {.TopMost = True}
                        Dim respuesta As DialogResult = MessageBox.Show(Dialog, "Transact USB Bridge ha descargado actualizaciones disponibles. No se ha detectado una hora válida para aplicarlas." & vbCrLf & "¿Desea aplicarlas ahora?", _
                                                                        "Actualización de Bridge", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
                        Dialog.Dispose()
                        If respuesta = Windows.Forms.DialogResult.OK Then
                            Me.actualizacion.SetAplicarAhora(True)
                        Else
                            Me.actualizacion.SetAplicarAhora(False)
                            Me.actualizacion.IniciarCicloEncuestaUsuario()
                        End If
                    End If
                End If
            End If
            ' The lock is released after any branch, so the next update event can prompt again.
            Me.controlLockEncuestaUsuario = False
        End If
    End Sub

    Private Sub GrabarLogErrorEnActualizacion(strMensaje As String, ex As Exception) Handles actualizacion.GrabarLog
        log.Error(strMensaje, ex)
    End Sub

    ''' <summary>
    ''' Shows a desktop alert that closes by itself after 60 seconds; type 16 + 0 is the stop icon
    ''' with a single OK button. Nothing is shown when running non-interactively.
    ''' </summary>
    Private Sub AvisoDeFalloEnConexion() Handles actualizacion.AvisoDeFalloEnConexion
        If UserInteractive() Then
            CreateObject("WScript.Shell").popup("TRANSACT NO LOGRA CONECTARSE AL SERVIDOR DE ACTUALIZACIONES" & vbCrLf & vbCrLf & _
                                                "POR FAVOR LLAME A SOPORTE TECNICO(TEL: 555-0100).", 60, "TRANSACT4 BRIDGE", 16 + 0)
        End If
    End Sub

    ''' <summary>
    ''' Saves the mode and hour chosen on the update thread, so DetectarActualizacionDescargada
    ''' reads them on later events.
    ''' </summary>
    Private Sub GuardarDatosActualizacion(ModoAplicaActualizacion As Integer, HoraAplicaActualizacion As String) Handles actualizacion.GuardarDatosActualizacionHandler
        Configuracion.GuardarModoAplicarActualizacion(ModoAplicaActualizacion, "")
        Configuracion.GuardarHoraAplicarActualizacion(HoraAplicaActualizacion, "")
    End Sub

    ''' <summary>
    ''' Leaves inactive mode: the saved flag is cleared first so the tray refresh after the restart
    ''' no longer shows the disabled state.
    ''' </summary>
    Private Sub ActivarBridge() Handles ObjPosController.BridgeActivado
        Configuracion.GuardarModoInactivo(False, "")
        Me.ObjPosController.IniciarTrasActualizacion()
        Me.ActualizarTrayIcon()
    End Sub

    ''' <summary>
    ''' The restart is delegated to the update thread and skipped if that thread was never created.
    ''' </summary>
    Private Sub ReiniciarBridge() Handles ObjPosController.ReiniciarBrigePOSController
        If Not IsNothing(Me.actualizacion) Then
            Me.actualizacion.ReiniciarBridge()
        End If
    End Sub

End Class
