Imports System.Threading
Imports System.IO
Imports System.Windows.Forms
Imports WelmeVo.BridgeUSB.NET.Interface.IBridgeUSB

''' <summary>
''' Exposes the USB bridge API on top of the shared POSController instance, which it takes in its
''' constructor and to which it forwards configuration, printer defaults, start and stop.
''' EnviarDatosAlPOS reads the six-character command code after the opening tag and acts on it. The
''' version command is answered locally. The activation command is the only one allowed while the
''' bridge is inactive. Every other command goes to the POS chosen by company and terminal, and its
''' reply is returned. When a download command gets an UPFRSP reply, the package path is taken from
''' the request and DescargarActualizacionAlPos stops the controller and launches ddl.exe. A
''' BackgroundWorker then drains the loader's output and restarts the controller.
''' ActualizacionEnCurso blocks all commands while the loader runs.
''' </summary>
<Serializable()>
Public Class BridgeUSBImp : Inherits MarshalByRefObject
    Implements IBridgeUSB

    ' *** LOGGING 
    Private Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType)

    ' *** CONSTANTES 

    '' POR AHORA LA DESCARGA SE HACE CON UN COMANDO ESPECIAL 
    Private Const COMANDO_ESPECIAL_DESCARGA As String = "UPFRQC"
    ''' <summary>
    ''' Activation is accepted only while Ctrl.ModoInactivo is true; the version command is answered
    ''' even while the bridge is inactive.
    ''' </summary>
    Private Const COMANDO_ESPECIAL_ACTIVACION_BRIDGE As String = "BRGRQC"
    Private Const COMANDO_ESPECIAL_VERSION_BRIDGE As String = "BVERQC"
    ''' <summary>
    ''' Fixed reply returned as-is after a successful activation, without contacting any POS.
    ''' </summary>
    Private Const RESPUESTA_ACTIVACION_BRIDGE As String = "<INICMD>BRGRSP<CAMPO>RESPCOD<VALOR>00<FS><FINCMD><LRC>00033"

    ' *** PARA EJECUTAR EL CARGADOR DE SOFTWARE 
    Private Ejecutar As New System.Diagnostics.Process
    ''' <summary>
    ''' Runs EsperarFin_DoWork off the calling thread so the loader can finish while the API
    ''' returns; its completion handler restarts the controller.
    ''' </summary>
    Friend WithEvents EsperarFin As New System.ComponentModel.BackgroundWorker

    Public Event PosConectado(Emp As String, Trm As String, Modelo As String, NroSerie As String) Implements IBridgeUSB.PosConectado
    Public Event PosDesconectado(Emp As String, Trm As String, Modelo As String, NroSerie As String) Implements IBridgeUSB.POSDesconectado
    Public Event ProxyEstadoConexion(Estado As String, IpServer As String, Puerto As String) Implements IBridgeUSB.ProxyEstadoConexion
    Public Event SolicitarProxyEstadoConexion() Implements IBridgeUSB.SolicitarProxyEstadoConexion

    ''' <summary>
    ''' Kept here as well as in the controller because IniciarCnxConProxy passes it to the proxy, so
    ''' SetearConfiguracion must run first for tracing to reach the proxy.
    ''' </summary>
    Private _TrazaEncendida As Boolean = False

    Private WithEvents Ctrl As POSController
    Private _objProxy As CnxTCPProxy

    Public Property PuertoBridge As Integer Implements IBridgeUSB.PuertoBridge

    ''' <summary>
    ''' Turns the controller's digit string into dotted pairs and wraps it in a BVERSP frame whose
    ''' trailer is the length of the inner data, zero-padded to five digits. Example: "010203"
    ''' becomes "01.02.03", the data
    ''' "BVERSP&lt;CAMPO&gt;BRIDGEVERSION&lt;VALOR&gt;01.02.03&lt;FS&gt;" has 45 characters, and the
    ''' trailer is "&lt;LRC&gt;00045".
    ''' </summary>
    Private Function ObtenerMensjeVersionBridge()

        Dim VersionBridge As String = String.Empty
        Dim StrVersionBridge As String = Ctrl.GetVersionBridge()

        ' Only six or eight characters are accepted; any other length, including empty, throws,
        ' and the exception reaches EnviarDatosAlPOS's handler, which logs and rethrows it.
        If StrVersionBridge.Count = 6 Then
            VersionBridge = StrVersionBridge.Substring(0, 2) & "." & StrVersionBridge.Substring(2, 2) & "." & StrVersionBridge.Substring(4, 2)
        ElseIf StrVersionBridge.Count = 8 Then
            VersionBridge = StrVersionBridge.Substring(0, 2) & "." & StrVersionBridge.Substring(2, 2) & "." & StrVersionBridge.Substring(4, 2) & "." & StrVersionBridge.Substring(6, 2)
        Else
            Throw New Exception("FORMATO DE VERSIOND DE BRIDGE NO VALIDO")
        End If

        Dim StrData As String = "BVERSP<CAMPO>BRIDGEVERSION<VALOR>" & VersionBridge & "<FS>"
        Dim Lrc As String = (StrData.Count.ToString).PadLeft(5, "0"c)
        Dim Mensaje As String = "<INICMD>" & StrData & "<FINCMD>" & "<LRC>" & Lrc

        Return Mensaje

    End Function
    ''' <summary>
    ''' These write-only properties change single printer defaults on the controller after
    ''' SetearConfiguracion has set them all at once.
    ''' </summary>
    Public WriteOnly Property ImpresoraPorDefecto As String Implements IBridgeUSB.ImpresoraPorDefecto
        Set(value As String)
            Ctrl.ImpresoraPorDefecto = value
        End Set
    End Property
    Public WriteOnly Property TipoImpresoraPorDefecto As Integer Implements IBridgeUSB.TipoImpresoraPorDefecto
        Set(value As Integer)
            Ctrl.TipoImpresionDefecto = value
        End Set
    End Property
    Public WriteOnly Property CantidadCopiasPorDefecto As Integer Implements IBridgeUSB.CantidadCopiasPorDefecto
        Set(value As Integer)
            Ctrl.CantidadCopiasPorDefecto = value
        End Set
    End Property
    Public WriteOnly Property SaltoDeLinea As Boolean Implements IBridgeUSB.SaltoDeLinea
        Set(value As Boolean)
            Ctrl.SaltoDeLinea = value
        End Set
    End Property
    Public WriteOnly Property MargenIzquierdo As Integer Implements IBridgeUSB.MargenIzquierdo
        Set(value As Integer)
            Ctrl.MargenIzquierdo = value
        End Set
    End Property
    Public Sub New()
        Ctrl = POSController.GetInstance
    End Sub
    Public Sub SetearConfiguracion(TipoEncriptacionSwitch As Integer,
                                   SegsTimeoutCnxSwitch As Integer,
                                   SegsTimeoutCnxPOS As Integer,
                                   ListaPuertosPOSParaBroadcast As List(Of Short),
                                   ListaNombresDispositivos As List(Of String),
                                   ImpresoraPorDefecto As String,
                                   TipoImpresoraPorDefecto As Integer,
                                   CantidadCopiasPorDefecto As Integer,
                                   MargenIzquierdoImpresora As Integer,
                                   ComandoDeCorteImpresora As String,
                                   SaltoDeLineaImpresora As Boolean,
                                   TrazaEncendida As Boolean,
                                   VersionBridge As String,
                                   SoportaActualizacionManual As Boolean,
                                   ModoInactivo As Boolean,
                                   ModoRecuperacionAnteErrores As Boolean) Implements IBridgeUSB.SetearConfiguracion

        _TrazaEncendida = TrazaEncendida

        Ctrl.SetearConfiguracion(TipoEncriptacionSwitch,
                                SegsTimeoutCnxSwitch,
                                SegsTimeoutCnxPOS,
                                ListaPuertosPOSParaBroadcast,
                                ListaNombresDispositivos,
                                ImpresoraPorDefecto,
                                TipoImpresoraPorDefecto,
                                CantidadCopiasPorDefecto,
                                MargenIzquierdoImpresora,
                                ComandoDeCorteImpresora,
                                SaltoDeLineaImpresora,
                                TrazaEncendida,
                                VersionBridge)

        ' These three are set as properties because the controller's SetearConfiguracion does not
        ' take them; ModoInactivo decides whether EnviarDatosAlPOS accepts anything but
        ' activation.
        Ctrl.SoportaActualizacionManual = SoportaActualizacionManual

        Ctrl.ModoInactivo = ModoInactivo
        Ctrl.ModoRecuperacionAnteErrores = ModoRecuperacionAnteErrores

    End Sub
    Public Sub Iniciar() Implements IBridgeUSB.Iniciar
        Try

            ' log4net is configured from the application configuration before the controller
            ' starts, so its startup is logged.
            log4net.Config.XmlConfigurator.Configure()

            Ctrl.Iniciar()

        Catch ex As Exception
            LoguearError(ex, "Error iniciando Bridge: " & ex.Message)
            Throw ex
        End Try
    End Sub
    Public Sub Detener() Implements IBridgeUSB.Detener
        Try
            ' The proxy exists only if IniciarCnxConProxy was called, and it is stopped before the
            ' controller.
            If Not IsNothing(_objProxy) Then
                _objProxy.Detener()
            End If

            log4net.Config.XmlConfigurator.Configure()
            Ctrl.Detener()
        Catch ex As Exception
            LoguearError(ex, "Error deteniendo Bridge: " & ex.Message)
            Throw ex
        End Try
    End Sub
    Public Sub IniciarCnxConProxy(DireccionProxy As String, PuertoProxy As Integer) Implements IBridgeUSB.IniciarCnxConProxy
        ' Passes this object so the proxy is tied to this bridge, along with the trace flag saved
        ' in SetearConfiguracion.
        _objProxy = New CnxTCPProxy(DireccionProxy, PuertoProxy, Me, _TrazaEncendida)
    End Sub
    Public Function EnviarDatosAlPOS(EmpCod As String,
                                     TermCod As String,
                                     strDatosAEnviarAlPOS As String,
                                     Timeout As Integer) As String Implements IBridgeUSB.EnviarDatosAlPOS
        Try

            ' Checked before anything else, so while the loader runs even version and activation
            ' requests are refused.
            If Ctrl.ActualizacionEnCurso Then
                Throw New Exception("ACTUALIZACION EN CURSO, ESPERE POR FAVOR")
            End If

            Dim objPOS As POS
            Dim StrRespuesta As String = ""
            ' Skips the eight-character "<INICMD>" tag and takes the six-character command code;
            ' input shorter than 14 characters throws here and is logged and rethrown below.
            Dim CodigoDeComando As String = strDatosAEnviarAlPOS.Substring(8, 6)

            Dim ComandoEspecialDescarga As Boolean = (CodigoDeComando = COMANDO_ESPECIAL_DESCARGA)
            Dim ComandoEspecialActivar As Boolean = (CodigoDeComando = COMANDO_ESPECIAL_ACTIVACION_BRIDGE)
            Dim ComandoEspecialVersion As Boolean = (CodigoDeComando = COMANDO_ESPECIAL_VERSION_BRIDGE)

            If ComandoEspecialVersion Then
                Return ObtenerMensjeVersionBridge()
            End If

            ' An inactive bridge accepts only activation, which enables the controller and clears
            ' the flag. An active bridge rejects a repeated activation. Neither case sends
            ' anything to a POS.
            If Ctrl.ModoInactivo Then

                If Not ComandoEspecialActivar Then
                    Throw New Exception("BRIDGE INACTIVO")
                End If

                Ctrl.ActivarBridge()
                Ctrl.ModoInactivo = False
                Return RESPUESTA_ACTIVACION_BRIDGE

            Else
                If ComandoEspecialActivar Then
                    Throw New Exception("BRIDGE YA SE ENCUENTRA ACTIVADO")
                End If
            End If


            ' The request goes to the POS matching company and terminal, and the reply is read
            ' after sending, within the given timeout.
            objPOS = Ctrl.ObtenerPOS(EmpCod, TermCod)
            objPOS.EnviarDesdeAPIAlPOS(strDatosAEnviarAlPOS, Timeout)
            StrRespuesta = objPOS.ObtenerRespuestaDelPOS

            'Si la actualizacion salio bien, intento actualizar
            If ComandoEspecialDescarga Then
                ' The package is installed only if the POS answered the download command with
                ' UPFRSP; any other reply is returned as-is.
                If StrRespuesta.Contains("UPFRSP") Then
                    Dim ind As String = "FILEDIR"
                    ' The path begins after "FILEDIR" plus seven characters, which is the length
                    ' of the "<VALOR>" tag, and ends at the next "<FS>". Example:
                    ' "...FILEDIR<VALOR>C:\p\a.zip<FS>..." gives "C:\p\a.zip".
                    Dim i As Integer = strDatosAEnviarAlPOS.IndexOf(ind) + ind.Count + 7
                    Dim Subcadena As String = strDatosAEnviarAlPOS.Substring(i)
                    Dim e As Integer = Subcadena.IndexOf("<FS>")
                    Dim FicheroCompleto As String = Subcadena.Substring(0, e)

                    If Not My.Computer.FileSystem.FileExists(FicheroCompleto) Then
                        Throw New Exception("PAQUETE DE ACTUALIZACION NO EXISTE " & FicheroCompleto)
                    End If

                    ' Only the file name is passed on as the name the package is unzipped under on
                    ' the POS.
                    Dim Nombre As String = IO.Path.GetFileName(FicheroCompleto)

                    DescargarActualizacionAlPos(FicheroCompleto, Nombre)
                End If
            End If


            Return StrRespuesta

        Catch ex As Exception
            LoguearError(ex, "Error Enviando Datos al POS: " & ex.Message)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Needs exactly one connected POS, since the loader is pointed at a single serial port. The
    ''' POS's details are copied before the controller stops, and listeners get a disconnect event.
    ''' If launching the loader throws, the controller is restarted here and the error rethrown. On
    ''' success the restart happens in EsperarFin_RunWorkerCompleted instead.
    ''' </summary>
    Public Sub DescargarActualizacionAlPos(Fichero As String, Nombre As String) Implements IBridgeUSB.DescargarActualizacionAlPos

        If POSController.GetInstance.ListarPOS.Count = 0 Then
            Throw New Exception("NO HAY POS CONECTADO")
        End If
        If Not POSController.GetInstance.ListarPOS.Count = 1 Then
            Throw New Exception("SOLO DEBE TENER UN POS CONECTADO PARA ACTUALIZAR")
        End If

        Dim objPOS As POS = POSController.GetInstance.ListarPOS.ElementAt(0)

        Dim PuertoPOS As Short = objPOS.PuertoCom
        Dim empc As String = objPOS.EmpCod
        Dim termc As String = objPOS.TermCod
        Dim modelo As String = objPOS.Modelo
        Dim nroserie As String = objPOS.NroSerie

        'POS DESCONECTADO
        RaiseEvent PosDesconectado(empc, termc, modelo, nroserie)

        '' SE DETIENE EL CONTROLADOR POR AHORA EN MANUAL
        POSController.GetInstance.Detener()

        ' One-second pause between stopping the controller and starting the loader on the same
        ' port.
        System.Threading.Thread.Sleep(1000)


        Try
            IniciarInstalacionAplicacion(PuertoPOS, Fichero, Nombre)
        Catch
            POSController.GetInstance.IniciarTrasActualizacion()
            Throw
        End Try

    End Sub
    Private Sub IniciarInstalacionAplicacion(puertoSerie As Short,
                                             archivo As String,
                                             nombreEnPos As String)

        ' The loader must sit next to the application executable; a missing file throws before the
        ' flag is set, so the caller's catch restarts the controller.
        Dim LugarDDL As String = Application.StartupPath & IO.Path.DirectorySeparatorChar & "ddl.exe"

        If Not My.Computer.FileSystem.FileExists(LugarDDL) Then
            Throw New Exception("BRIDGE NO ENCUENTRA ARCHIVO " & LugarDDL)
        End If

        Ejecutar.StartInfo.FileName = LugarDDL

        ' Example: port 3, file C:\pkg.zip and name pkg.zip give "-p3 -b115200 C:\pkg.zip
        ' *UNZIP=pkg.zip"; paths with spaces are quoted by ArgumentoLineaComandos.
        Dim parametros As String = "-p" & puertoSerie & " -b115200 " & ArgumentoLineaComandos(archivo) & " " & ArgumentoLineaComandos("*UNZIP=" & nombreEnPos)

        Ejecutar.StartInfo.Arguments = parametros
        Ejecutar.StartInfo.UseShellExecute = False
        Ejecutar.StartInfo.CreateNoWindow = True
        Ejecutar.StartInfo.RedirectStandardError = False
        ' Standard output is redirected, so EsperarFin_DoWork must read it to the end; an unread
        ' pipe can fill and stall the child process.
        Ejecutar.StartInfo.RedirectStandardOutput = True

        Ejecutar.Start()

        ' Set only after Start succeeds, so a failed launch never leaves EnviarDatosAlPOS locked
        ' out.
        Ctrl.ActualizacionEnCurso = True
        EsperarFin.RunWorkerAsync()

    End Sub
    ''' <summary>
    ''' Quotes one argument so that Windows command-line parsing gives back the same text. Values
    ''' without space, tab or quote pass unchanged, while empty text becomes "". Backslashes before
    ''' a quote or before the closing quote are doubled, and each quote gets one more backslash.
    ''' Example: C:\a b\ becomes "C:\a b\\", and a"b becomes "a\"b".
    ''' </summary>
    Private Shared Function ArgumentoLineaComandos(valor As String) As String
        If valor.Length > 0 AndAlso valor.IndexOfAny(New Char() {" "c, ControlChars.Tab, """"c}) < 0 Then
            Return valor
        End If
        Dim sb As New System.Text.StringBuilder("""")
        Dim barras As Integer = 0
        For Each c As Char In valor
            If c = "\"c Then
                barras += 1
            ElseIf c = """"c Then
                sb.Append("\"c, barras * 2 + 1)
                sb.Append(c)
                barras = 0
            Else
                sb.Append("\"c, barras)
                sb.Append(c)
                barras = 0
            End If
        Next
        sb.Append("\"c, barras * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Echoes each loader output line to the console until the stream ends, then waits for the
    ''' process to exit so ExitCode can be read.
    ''' </summary>
    Private Sub EsperarFin_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles EsperarFin.DoWork
        While Not Ejecutar.StandardOutput.EndOfStream
            Console.WriteLine(Ejecutar.StandardOutput.ReadLine())
            System.Threading.Thread.Sleep(50)
        End While
        Ejecutar.WaitForExit()
    End Sub
    Private Sub EsperarFin_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles EsperarFin.RunWorkerCompleted
        ' The exit code only chooses the console message; both outcomes clear the update flag and
        ' restart the controller.
        Dim CodigoRetorno As Integer = Ejecutar.ExitCode
        If CodigoRetorno = 0 Then
            Console.WriteLine("FINALIZADO OK")
        Else
            Console.WriteLine("FINALIZADO CON ERROR ")
        End If

        Ctrl.ActualizacionEnCurso = False

        ''Inicio La Ejecucion Normal
        POSController.GetInstance.IniciarTrasActualizacion()
    End Sub

    ''' <summary>
    ''' Re-raises the controller's connection event to this object's listeners; a listener's
    ''' exception is logged and rethrown into the controller.
    ''' </summary>
    Public Sub PosConectado_Handles(Emp As String, Trm As String, Modelo As String, NroSerie As String) Handles Ctrl.PosConectado
        Try
            RaiseEvent PosConectado(Emp, Trm, Modelo, NroSerie)
        Catch ex As Exception
            LoguearError(ex, "Error Conectando POS: " & ex.Message)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Same relay for disconnection; DescargarActualizacionAlPos also raises this event directly
    ''' before stopping the controller.
    ''' </summary>
    Public Sub PosDesconectado_Handles(Emp As String, Trm As String, Modelo As String, NroSerie As String) Handles Ctrl.PosDesconectado
        Try
            RaiseEvent PosDesconectado(Emp, Trm, Modelo, NroSerie)
        Catch ex As Exception
            LoguearError(ex, "Error Desonectando POS: " & ex.Message)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Builds a snapshot table with one row per connected POS; with none connected it has the
    ''' columns but no rows.
    ''' </summary>
    Public Function ListaDePOSConectados() As DataTable Implements IBridgeUSB.ListaDePOSConectados
        Try
            Dim Tabla As New DataTable("POS")
            Tabla.Columns.Add("Puerto")
            Tabla.Columns.Add("Empresa")
            Tabla.Columns.Add("Terminal")
            Tabla.Columns.Add("Modelo")
            Tabla.Columns.Add("NroSerie")
            Tabla.Columns.Add("UltimoEstado")

            ' The lock is taken on the list object the controller returns, so enumeration doesn't
            ' race with code that locks the same list.
            SyncLock POSController.GetInstance.ListarPOS
                For Each objPOS As POS In POSController.GetInstance.ListarPOS
                    ' UltimoEstado holds only the time of day of the last keep-alive, formatted as
                    ' HH:mm:ss.
                    Tabla.Rows.Add(objPOS.PuertoCom, objPOS.EmpCod, objPOS.TermCod, objPOS.Modelo, objPOS.NroSerie, Format(objPOS.UltTmstKeepAlive, "HH:mm:ss"))
                Next
            End SyncLock

            Return Tabla

        Catch ex As Exception
            LoguearError(ex, "Error Obteniendo Listas de POS Conectados: " & ex.Message)
            Throw ex
        End Try
    End Function

    Public Sub NotificarCambioEstadoProxy(Estado As String, IpServer As String, Puerto As String) _
        Implements IBridgeUSB.NotificarCambioEstadoProxy

        ' Relays a proxy state change to this object's listeners.
        RaiseEvent ProxyEstadoConexion(Estado, IpServer, Puerto)
    End Sub
    Public Sub ActualizarEstadoProxy() _
        Implements IBridgeUSB.ActualizarEstadoProxy

        ' Raises a request event; the state itself comes back through NotificarCambioEstadoProxy.
        RaiseEvent SolicitarProxyEstadoConexion()
    End Sub
    Private Sub LoguearError(ex As Exception, StrMensaje As String)
        log.Error(StrMensaje, ex)
    End Sub

    ''' <summary>
    ''' Returning Nothing gives this remoted object an unlimited lease, so .NET Remoting never
    ''' collects it while clients hold references.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function


End Class
