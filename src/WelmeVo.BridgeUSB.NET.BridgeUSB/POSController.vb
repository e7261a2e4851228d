Imports System.Timers
Imports WelmeVo.BridgeUSB.NET.Interface.IBridgeUSB
Imports System.Reflection.MethodBase
Imports System.Management

Public Class POSController
    Private Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    Public Event PosConectado(ByVal Emp As String, ByVal Trm As String, ByVal Modelo As String, ByVal NroSerie As String)
    Public Event PosDesconectado(ByVal Emp As String, ByVal Trm As String, ByVal Modelo As String, ByVal NroSerie As String)
    Public Event BridgeActivado()

    Private _TrazaEncendida As Boolean = False
    Private _VersionBridge As String
    Private _ModoInactivo As Boolean = False
    ''' <summary>
    ''' Single shared instance, created by GetInstance. The constructor is private.
    ''' </summary>
    Private Shared instance As POSController
    Private ListaDePOS As List(Of POS)
    Private WithEvents tmrActualizarListaPOS As New Timer
    Private INTERVALO_SEGUNDOS_ACTUALIZACION As Integer = 60
    Private TmrEnEjecucion As Boolean
    Private WithEvents NCCtrl As ComController = ComController.GetInstance


    Private _TipoEncriptacionSwitch As Integer
    Private _SegsTimeoutCnxSwitch As Integer
    Private _SegsTimeoutCnxPOS As Integer

    Private _ImpresoraPorDefecto As String = ""
    Private _TipoImpresoraPorDefecto As Integer = 0
    Private _CantidadCopiasPorDefecto As Integer = 1
    Private _MargenIzquierdoImpresora As Integer = -1
    Private _ComandoDeCorteImpresora As String = String.Empty
    Private _SaltoDeLineaImpresora As Boolean = True

    'Parametros detección y conexión de POS
    Private _ListaPuertosPOSParaBroadcast As List(Of Short)
    Private _ListaNombresDispositivos As List(Of String)

    ' Puede haber una actualizacion enCUrso que no detecto el bridge
    Public Property ActualizacionEnCurso As Boolean = False
    Public Property SoportaActualizacionManual As Boolean = False

    ' Como el Bridge recuperado debe poder iniciar estos componentes y verificar si hay actualizacion
    ' Hasta tanto no sea actualizado desde la version defectuosa 0066 y anteriores,
    ' esta property no podra ser sacada del modo init perezoso y debera iniciar a mano los pasos de inicio
    ' siendo estos tres vitales:
    ' 1) POS Hand Shake
    Private _ModoRecuperacionAnteErrores As Boolean = False

    Public Shared Event ReiniciarBrigePOSController()
    Private Sub New()

    End Sub

    Public Shared Function GetInstance() As POSController
        If instance Is Nothing Then instance = New POSController()
        Return instance
    End Function
    ''' <summary>
    ''' Each setter stores the value for future POS and also updates the connected ones.
    ''' </summary>
    Public WriteOnly Property ImpresoraPorDefecto As String
        Set(value As String)
            _ImpresoraPorDefecto = value
            POSActualizarImpresoraPorDefecto()
        End Set
    End Property

    Public WriteOnly Property TipoImpresionDefecto As Integer
        Set(value As Integer)
            _TipoImpresoraPorDefecto = value
            POSActualizarImpresoraPorDefecto()
        End Set
    End Property

    Public WriteOnly Property CantidadCopiasPorDefecto As Integer
        Set(value As Integer)
            _CantidadCopiasPorDefecto = value
            POSActualizarImpresoraPorDefecto()
        End Set
    End Property

    Public WriteOnly Property SaltoDeLinea As Boolean
        Set(value As Boolean)
            _SaltoDeLineaImpresora = value
            POSActualizarImpresoraPorDefecto()
        End Set
    End Property

    Public Property ModoInactivo As Boolean
        Set(value As Boolean)
            _ModoInactivo = value
        End Set
        Get
            Return _ModoInactivo
        End Get
    End Property

    Public Property ModoRecuperacionAnteErrores As Boolean
        Get
            Return _ModoRecuperacionAnteErrores
        End Get
        Set(value As Boolean)
            _ModoRecuperacionAnteErrores = value
        End Set
    End Property

    Public WriteOnly Property MargenIzquierdo As Integer
        Set(value As Integer)
            _MargenIzquierdoImpresora = value
            POSActualizarImpresoraPorDefecto()
        End Set
    End Property

    ''' <summary>
    ''' Must run before Iniciar, because the first scan inside Iniciar reads the port and name
    ''' lists. The lists are kept by reference, so later changes made by the caller take effect
    ''' in the next scan.
    ''' </summary>
    Public Sub SetearConfiguracion(
        TipoEncriptacionSwitch As Integer,
        SegsTimeoutCnxSwitch As Integer,
        SegsTimeoutCnxPOS As Integer,
        ListaPuertosPOSParaBroadcast As List(Of Short),
        ListaNombreDispositivos As List(Of String),
        ImpresoraPorDefecto As String,
        TipoImpresoraPorDefecto As Integer,
        CantidadCopiasPorDefecto As Integer,
        MargenIzquierdoImpresora As Integer,
        ComandoDeCorteImpresora As String,
        SaltoDeLineaImpresora As Boolean,
        TrazaEncendida As Boolean,
        VersionBridge As String)

        _TrazaEncendida = TrazaEncendida
        _VersionBridge = VersionBridge
        _TipoEncriptacionSwitch = TipoEncriptacionSwitch
        _SegsTimeoutCnxSwitch = SegsTimeoutCnxSwitch
        _SegsTimeoutCnxPOS = SegsTimeoutCnxPOS

        _ListaPuertosPOSParaBroadcast = ListaPuertosPOSParaBroadcast
        _ListaNombresDispositivos = ListaNombreDispositivos


        _ImpresoraPorDefecto = ImpresoraPorDefecto
        _TipoImpresoraPorDefecto = TipoImpresoraPorDefecto
        _CantidadCopiasPorDefecto = CantidadCopiasPorDefecto
        _MargenIzquierdoImpresora = MargenIzquierdoImpresora
        _ComandoDeCorteImpresora = ComandoDeCorteImpresora
        _SaltoDeLineaImpresora = SaltoDeLineaImpresora
    End Sub

    Public Sub Iniciar()
        ListaDePOS = New List(Of POS)
        ' One pass runs at once, so ports are scanned without waiting for the first interval.
        ' The handler does not use its arguments, so Nothing is passed.
        tmrActualizarListaPOS_Elapsed(Nothing, Nothing)
        ' 60 seconds * 1000 = 60000 ms.
        tmrActualizarListaPOS.Interval = INTERVALO_SEGUNDOS_ACTUALIZACION * 1000
        tmrActualizarListaPOS.Start()
    End Sub

    ' Con motivo del relanzamiento dentro del update se necesita reiniciar el timer desde y por fuera del
    ' Bridge que esta actualizando ya que no le enviara ningun mensaje una vez que se dio cuenta de la nueva 
    ' version del ejecutable
    Public Sub IniciarTrasActualizacion()

        ' Reiniciamos por si el timer estaba detenido 
        tmrActualizarListaPOS.Start()
        ' Reiniciamos por si el hand shake estaba detenido 
        POSHandShake.GetInstance.Iniciar()
        ' Reiniciamos por si el controler no estaba prendido
        NCCtrl.Iniciar()

        ' Reiniciamos por si estaba detenido
        ComPOSController.GetInstance.Iniciar()

    End Sub

    Public Sub Detener()
        ' Components are stopped in the reverse order of IniciarTrasActualizacion, so the
        ' timer stops last.
        ComPOSController.GetInstance.Detener()
        NCCtrl.Detener()
        POSHandShake.GetInstance.Detener()
        tmrActualizarListaPOS.Stop()
        ' The list is copied and cleared before each POS is disconnected, so PosDesconectado
        ' handlers already see an empty ListarPOS.
        Dim ListaPosSeDesconectaron As New List(Of POS)
        SyncLock ListaDePOS
            For Each objPos In ListaDePOS
                ListaPosSeDesconectaron.Add(objPos)
            Next
            ListaDePOS.Clear()
        End SyncLock
        For Each objPosDesconectada In ListaPosSeDesconectaron
            objPosDesconectada.Desconectar()
            RaiseEvent PosDesconectado(objPosDesconectada.EmpCod, objPosDesconectada.TermCod, objPosDesconectada.Modelo, objPosDesconectada.NroSerie)
        Next
        ListaPosSeDesconectaron.Clear()

    End Sub

    Function RevisarActualizacionEnCurso() As Boolean
        Return ActualizacionEnCurso
    End Function

    Public Sub ActivarBridge()
        RaiseEvent BridgeActivado()
    End Sub

    ''' <summary>
    ''' Pushes the settings to every POS already connected. A POS created later gets the stored
    ''' values through its constructor. The cut command is not pushed here, so it reaches only
    ''' POS created after SetearConfiguracion. Until Iniciar creates ListaDePOS, this loop and
    ''' every setter that calls it throw.
    ''' </summary>
    Private Sub POSActualizarImpresoraPorDefecto()
        SyncLock ListaDePOS
            For Each objPos In ListaDePOS
                objPos.ImpresoraPorDefecto = _ImpresoraPorDefecto
                objPos.TipoImpresionDefecto = _TipoImpresoraPorDefecto
                objPos.CantidadCopiasDefecto = _CantidadCopiasPorDefecto
                objPos.MargenIzquierdoImpresora = _MargenIzquierdoImpresora
                objPos.SaltoDeLineaImpresora = _SaltoDeLineaImpresora
            Next
        End SyncLock

    End Sub
    Private Sub tmrActualizarListaPOS_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tmrActualizarListaPOS.Elapsed
        ' System.Timers.Timer raises Elapsed on pool threads, so a pass still running when the
        ' next tick fires makes that tick return without scanning.
        If TmrEnEjecucion Then Exit Sub
        Try
            TmrEnEjecucion = True
            ActualizarListaDePOS()

        Catch ex As Exception
            Throw ex
        Finally
            TmrEnEjecucion = False
        End Try
    End Sub

    Private Sub ActualizarListaDePOS()
        For Each StrNroPuerto In System.IO.Ports.SerialPort.GetPortNames

            Try
                Dim NroPuerto As Short
                ' "COM3" gives 3. A name that does not parse to a Short throws, and the empty
                ' catch skips that port while the other ports are still scanned.
                NroPuerto = CShort(StrNroPuerto.Replace("COM", ""))
                If Not HayPOSConectadoEnPuerto(NroPuerto) Then
                    ' A port joins ListaDePOS only when its POS raises POSConectado after the
                    ' handshake. Until then HayPOSConectadoEnPuerto stays False, so every scan
                    ' queues the port again with a new POS object.
                    AgregarAListaDeNegociacionConHard(NroPuerto)
                End If
            Catch ex As Exception

            End Try

        Next
    End Sub


    ''' <summary>
    ''' Returns the live list itself, so callers see later additions and removals.
    ''' </summary>
    Public ReadOnly Property ListarPOS As List(Of POS)

        Get
            Return ListaDePOS
        End Get
    End Property

    Public Function ObtenerPOS(ByVal EmpCod As String, ByVal TermCod As String) As POS
        Dim p As POS
        p = Nothing
        p = BuscarPOS(EmpCod, TermCod)
        '  Se analiza si no encontro el pos. 
        ' esto puede ocurrir ppor que su actualización de lista de puertos puede estar dimileada.
        ' entonces detiene la actualización de lista de pos activos y reactualiza la lista
        '  para asegurar la búsqueda
        If IsNothing(p) Then
            ' This rescan calls ActualizarListaDePOS directly, without the TmrEnEjecucion
            ' guard, so it can run at the same time as a timer pass.
            ActualizarListaDePOS()
            p = BuscarPOS(EmpCod, TermCod)
        End If
        If IsNothing(p) Then
            ' se acaba de agregar un caso de POS que no tiene TermCod para i711 y de emp cod -1
            'si el EMP Cod viene por acquirer entra al cod -1, caso contra, se lanza la puteada
            'el no tener hardware fuera evidencia en el acquirer
            p = BuscarPOS("-1", "-1")
        End If

        If IsNothing(p) Then
            Dim strMsge = "POS con EmpCod: " & EmpCod & " y TermCod: " & TermCod & " no encontrado!"
            'Se acaba de habilitar la posibilidad de transaccionar solo por merchant
            'Esta habilitado para i3000 o equipos que sí lo requieran y sólo lo haran aquellos 
            'comercios qeu tengan habilitado el modelo en que no se determinan tipos de lectoras
            'Ej Black 
            If String.IsNullOrEmpty(TermCod) Then strMsge = "POS con EmpCod: " & EmpCod & " no encontrado!"
            ' When TermCod is empty the message leaves it out.
            Throw New Exception(strMsge)

        End If
        Return p

    End Function

    'Pos con TermCod = "" deben ser valuados solo si en la lista de equipos existe un unico POS 
    'cuyo EmpCod se corresponda con lo provisto por el servidor remoto.
    Private Function BuscarPOS(ByVal EmpCod As String, ByVal TermCod As String) As POS
        Dim POSByEmpCod As POS

        ' An empty TermCod matches by EmpCod alone only when exactly one POS is connected.
        ' With more POS it falls through to the loop, where it matches only a POS whose
        ' TermCod is also empty. VB string "=" treats Nothing and "" as equal.
        SyncLock ListaDePOS
            If String.IsNullOrEmpty(TermCod) And ListaDePOS.Count = 1 Then
                'Buscar Pos Encontrado por Merchant Sólo si tiene un solo equipo conectado. Sólo en este caso el comercio es soportado. 

                POSByEmpCod = ListaDePOS.ElementAt(0)
                If POSByEmpCod.EmpCod = EmpCod Then
                    Return POSByEmpCod
                End If
            End If
            For Each objPos As POS In ListaDePOS
                Dim LaEmpresaCorresponde As Boolean
                Dim ElTerminalCorrespone As Boolean
                Dim ElComercioDeConexionCorresponde As Boolean
                Dim PosConComercioCodPermitido As Boolean

                LaEmpresaCorresponde = (objPos.EmpCod = EmpCod)
                ElTerminalCorrespone = (objPos.TermCod = TermCod)

                ' An EmpCod of "-1" matches the first POS whose EmpCod is also "-1", whatever its
                ' TermCod. For example, ("-1", "7") returns a POS with EmpCod "-1" and TermCod
                ' "3".
                ElComercioDeConexionCorresponde = (EmpCod = "-1")
                PosConComercioCodPermitido = LaEmpresaCorresponde And ElComercioDeConexionCorresponde

                If (LaEmpresaCorresponde And ElTerminalCorrespone) Or PosConComercioCodPermitido Then
                    Return objPos
                End If
            Next
        End SyncLock
        Return Nothing

    End Function

    Private Sub AgregarAListaDeNegociacionConHard(ByVal Puerto As Short) Handles NCCtrl.PuertoConectado
        Dim objPos As POS
        ' The port list is checked before the device-name check, so ports outside the list
        ' never reach the WMI query.
        If Not VerificarListaDePOSParaBroadcast(Puerto) Then
            Exit Sub
        End If

        If Not VerificarTipoDispositivoConectado(Puerto) Then
            Exit Sub
        End If

        If _TrazaEncendida Then LoguearTraza("PUERTO SERIAL NUEVO: " & CStr(Puerto))
        ' The POS starts with the printer settings stored at this moment.
        objPos = New POS(Puerto, _TipoEncriptacionSwitch, _SegsTimeoutCnxSwitch, _SegsTimeoutCnxPOS,
                         _ImpresoraPorDefecto, _TipoImpresoraPorDefecto, _CantidadCopiasPorDefecto, _MargenIzquierdoImpresora, _ComandoDeCorteImpresora,
                          _SaltoDeLineaImpresora, _TrazaEncendida, _VersionBridge)

        ' POSFueConectado adds the POS to the list once the handshake finishes.
        AddHandler objPos.POSConectado, AddressOf POSFueConectado
        AddHandler objPos.ReiniciarBrigeComPOSController, AddressOf POSControllerReiniciarBridge
        POSHandShake.GetInstance.AgregarPOSAColaDeNegociacion(objPos)
    End Sub

    Private Function VerificarTipoDispositivoConectado(ByVal puerto As Short) As Boolean
        ' se obtienen los dispositivos COM disponible (conectado ) en el sistema
        Try

            Dim stringMO As String
            Dim objectName As String

            ' se loguea la lista de dispositivos
            If _TrazaEncendida Then
                For Each disp In _ListaNombresDispositivos
                    LoguearTraza("Lista dispositivos: " & disp)
                Next
            End If
            ' Si viene vacio la lista no se busca nada particular y se da por detectado
            If IsNothing(_ListaNombresDispositivos) OrElse _ListaNombresDispositivos.Count = 0 Then
                Return True
            End If
            ' sino hay 1 o mas dispositivos habilitados para conectar,
            'se inicia la búsqueda de dispositivos disponibles en el Sistema

            objectName = String.Empty
            ' se busca en el administrador de dispositivos 
            'los dispositivos conectados actualmente; que sean puertos seriales y coincidan con el 
            ' puerto que se dispara para conectarse

            Dim scope As String = "root\cimv2"
            Dim path As String = Nothing
            ' Port captions end in the port name in brackets, as in "USB Serial Port (COM1)", so
            ' port 1 builds "%(COM1)%", which does not match COM10 to COM19. Only devices
            ' reporting ConfigManagerErrorCode 0 are returned.
            Dim select1 As String = "SELECT * FROM Win32_PnPEntity WHERE ClassGuid=""{4d36e978-e325-11ce-bfc1-08002be10318}"" AND Caption LIKE ""%(COM" & puerto & ")%"" AND ConfigManagerErrorCode = 0"
            Dim seldisp As New ManagementObjectSearcher(scope, select1)
            Dim disps As ManagementObjectCollection = seldisp.Get()

            If Not IsNothing(disps) Then
                For Each queryObj As ManagementObject In disps
                    If Not IsNothing(queryObj) Then
                        For Each disp As String In _ListaNombresDispositivos
                            ' Each name is tried against DeviceID, Caption, Description, Name,
                            ' Service and Manufacturer in that order, and the first hit
                            ' accepts the port. A property that is null reads as empty, so
                            ' the remaining properties are still tried.
                            Try
                                stringMO = Convert.ToString(queryObj("DeviceID"))
                                If stringMO.Trim.ToLower.Contains(disp.Trim.ToLower) Then
                                    LoguarDispositivoAEncuestar(queryObj, disp)
                                    Return True
                                End If

                                stringMO = Convert.ToString(queryObj("Caption"))
                                If stringMO.Trim.ToLower.Contains(disp.Trim.ToLower) Then
                                    LoguarDispositivoAEncuestar(queryObj, disp)
                                    Return True
                                End If
                                stringMO = Convert.ToString(queryObj("Description"))
                                If stringMO.Trim.ToLower.Contains(disp.Trim.ToLower) Then
                                    LoguarDispositivoAEncuestar(queryObj, disp)
                                    Return True
                                End If
                                stringMO = Convert.ToString(queryObj("Name"))
                                If stringMO.Trim.ToLower.Contains(disp.Trim.ToLower) Then
                                    LoguarDispositivoAEncuestar(queryObj, disp)
                                    Return True
                                End If
                                stringMO = Convert.ToString(queryObj("Service"))
                                If stringMO.Trim.ToLower.Contains(disp.Trim.ToLower) Then
                                    LoguarDispositivoAEncuestar(queryObj, disp)
                                    Return True
                                End If
                                stringMO = Convert.ToString(queryObj("Manufacturer"))
                                If stringMO.Trim.ToLower.Contains(disp.Trim.ToLower) Then
                                    LoguarDispositivoAEncuestar(queryObj, disp)
                                    Return True
                                End If


                            Catch ex As Exception

                            End Try
                        Next

                    End If
                Next
            End If

            Return False


        Catch ex As Exception
            Return True
        End Try

    End Function

    Private Sub LoguarDispositivoAEncuestar(ByVal queryObj As ManagementObject, ByVal nombre As String)
        Try
            Dim stringMO As String = String.Empty
            Dim stringMOID As String = queryObj("DeviceID").ToString
            Dim stringMOD As String = queryObj("Description").ToString
            Dim stringMOC As String = queryObj("Caption").ToString
            Dim stringMON As String = queryObj("Name").ToString
            Dim stringMOS As String = queryObj("Service").ToString

            stringMO = "DISPOSITIVO DETECTADO... CRITERIO( " & nombre & " ) --  DISPOSITIVO(ID=" & stringMOID & " DESC=" & stringMOD & " CAPTION=" & stringMOC & " NAME=" & stringMON & " SERVICE=" & stringMOS & ")"

            LoguearTraza(stringMO)
        Catch ex As Exception
            LoguearTraza("ERROR EN LOGUARDISPOSITIVOAENCUESTAR : " & ex.Message)
        End Try

    End Sub

    Private Sub POSFueConectado(objPos As POS)
        ' An entry with the same EmpCod/TermCod, for example the same terminal coming back on
        ' another port, is disconnected and replaced. No PosDesconectado is raised for it.
        ' BuscarPOS rules apply here too, so an empty TermCod with one POS connected replaces
        ' that POS by EmpCod.
        SyncLock ListaDePOS
            EliminarPosSiYaExiste(objPos.EmpCod, objPos.TermCod)
            ListaDePOS.Add(objPos)
        End SyncLock
        RaiseEvent PosConectado(objPos.EmpCod, objPos.TermCod, objPos.Modelo, objPos.NroSerie)
    End Sub

    Private Sub EliminarPosSiYaExiste(ByVal EmpCod As String, ByVal TermCod As String)
        Dim PosBuscado As POS
        PosBuscado = BuscarPOS(EmpCod, TermCod)
        If Not IsNothing(PosBuscado) Then
            ListaDePOS.Remove(PosBuscado)
            RemoveHandler PosBuscado.POSConectado, AddressOf POSFueConectado
            PosBuscado.Desconectar()
            PosBuscado = Nothing
            GC.Collect()
        End If
    End Sub

    Private Sub POSFueDesconectado(ByVal Puerto As Short) Handles NCCtrl.PuertoDesconectado
        If _TrazaEncendida Then LoguearTraza("PUERTO SERIAL DESCONECTADO: " & CStr(Puerto))
        Dim PosBuscado As POS
        PosBuscado = ObtenerPOSEnPuerto(Puerto)
        If Not IsNothing(PosBuscado) Then
            SyncLock ListaDePOS
                ListaDePOS.Remove(PosBuscado)
            End SyncLock
            RemoveHandler PosBuscado.POSConectado, AddressOf POSFueConectado
            ' Here PosDesconectado is raised before Desconectar, while Detener raises it
            ' after.
            RaiseEvent PosDesconectado(PosBuscado.EmpCod, PosBuscado.TermCod, PosBuscado.Modelo, PosBuscado.NroSerie)
            PosBuscado.Desconectar()
            PosBuscado = Nothing
            GC.Collect()
        End If

    End Sub

    Private Function ObtenerPOSEnPuerto(ByVal Puerto As Short) As POS
        SyncLock ListaDePOS
            For Each objPos In ListaDePOS
                If objPos.PuertoCom = Puerto Then
                    Return objPos
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    '  Dice si el POS ya reacciono. 
    Private Function HayPOSConectadoEnPuerto(ByVal NroPuertoCom As Short) As Boolean
        SyncLock ListaDePOS
            For Each objPos In ListaDePOS
                If objPos.PuertoCom = NroPuertoCom Then
                    Return True
                End If
            Next
        End SyncLock
        Return False
    End Function

    Private Function VerificarListaDePOSParaBroadcast(ByVal NroPuertoCom As Short) As Boolean
        ' An empty or unset port list lets every port into the handshake.
        If IsNothing(_ListaPuertosPOSParaBroadcast) OrElse _ListaPuertosPOSParaBroadcast.Count = 0 Then
            ' si no se definio una lista de equipos para negociación broadcast; todos los que reaccionen ingresan al boradcast
            Return True
        End If
        For Each PuertoPermitido In _ListaPuertosPOSParaBroadcast
            If PuertoPermitido = NroPuertoCom Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Function VerificarListaNombreDispositivo(ByVal NombreDispositivo As String) As Boolean
        If IsNothing(_ListaNombresDispositivos) OrElse _ListaNombresDispositivos.Count = 0 Then
            ' si no se definio una lista de equipos para negociación broadcast; todos los que reaccionen ingresan al boradcast
            Return True
        End If

        For Each NombrePermitido In _ListaNombresDispositivos
            Dim cad As String
            ' Case-insensitive substring match after trimming, so the entry "ing" accepts
            ' "Ingenico USB".
            cad = NombreDispositivo.ToLower.Trim
            If cad.Contains(NombrePermitido.ToLower.Trim) Then
                Return True
            End If
        Next


        Return False
    End Function


    ' notar vinculador con el evento que determina errores reqeuridos como validos para reiniciar el bridge
    'y que viene en  cadena desde pos.vb ,
    Public Sub POSControllerReiniciarBridge()

        If Me.ModoRecuperacionAnteErrores Then
            LoguearTraza("MODORECUPERACION ANTE ERRORES ACTIVADO --- CANTIDAD REINTENTOS: " & Me._contadorReinicios)
            ' The restart is raised only in recovery mode, and only when the counter has
            ' reached 10. The counter starts at 0, so the first restart comes on the 11th
            ' call. It then resets to 0 and the increment below leaves it at 1, so each later
            ' restart comes every 10th call.
            If Me._contadorReinicios < 10 Then
                ' salimos porque recien contamos
            Else
                Me._contadorReinicios = 0
                LoguearTraza("MODORECUPERACION ANTE ERRORES ACTIVADO --- REINICIANDO")
                RaiseEvent ReiniciarBrigePOSController()
            End If
            Me._contadorReinicios += 1

        End If


    End Sub
    Private _contadorReinicios As Integer

    Public Function GetVersionBridge() As String
        Return _VersionBridge
    End Function

    Private Sub LoguearTraza(ByVal StrMensaje As String)
        log.Info(StrMensaje)
    End Sub
End Class
