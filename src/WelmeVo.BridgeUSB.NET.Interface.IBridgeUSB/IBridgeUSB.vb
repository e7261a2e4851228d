''' <summary>
''' Defines a bridge component that is started and stopped, connects to a proxy at a given address
''' and port, sends string data to a terminal identified by EmpCod and TermCod within a Timeout and
''' returns a String, and lists connected terminals as a DataTable. Print defaults are write-only
''' properties and are also passed in bulk through SetearConfiguracion, along with timeouts,
''' broadcast ports, device names and mode flags. Events report terminals connecting or
''' disconnecting and the proxy connection state. NotificarCambioEstadoProxy takes the same three
''' parameters as ProxyEstadoConexion, while SolicitarProxyEstadoConexion carries none.
''' </summary>
Public Interface IBridgeUSB

    Property PuertoBridge As Integer

    WriteOnly Property ImpresoraPorDefecto As String
    WriteOnly Property TipoImpresoraPorDefecto As Integer
    WriteOnly Property CantidadCopiasPorDefecto As Integer
    WriteOnly Property SaltoDeLinea As Boolean
    WriteOnly Property MargenIzquierdo As Integer

    Sub Iniciar()
    Sub Detener()
    Sub IniciarCnxConProxy(ByVal DireccionProxy As String, ByVal PuertoProxy As Integer)
    Function EnviarDatosAlPOS(ByVal EmpCod As String, ByVal TermCod As String, ByVal strDatosAEnviarAlPOS As String, ByVal Timeout As Integer) As String
    Function ListaDePOSConectados() As DataTable

    Sub ActualizarEstadoProxy()
    Sub DescargarActualizacionAlPos(ByVal Fichero As String, ByVal Nombre As String)
    Sub NotificarCambioEstadoProxy(ByVal Estado As String, ByVal IpServer As String, ByVal Puerto As String)

    Event PosConectado(ByVal Emp As String, ByVal Trm As String, ByVal Modelo As String, ByVal NroSerie As String)
    Event POSDesconectado(ByVal Emp As String, ByVal Trm As String, ByVal Modelo As String, ByVal NroSerie As String)
    Event ProxyEstadoConexion(ByVal Estado As String, ByVal IpServer As String, ByVal Puerto As String)

    Event SolicitarProxyEstadoConexion()

    Sub SetearConfiguracion(ByVal TipoEncriptacionSwitch As Integer, _
                            ByVal SegsTimeoutCnxSwitch As Integer, _
                            ByVal SegsTimeoutCnxPOS As Integer, _
                            ByVal ListaPuertosPOSParaBroadcast As List(Of Short), _
                            ByVal ListaNombresDispositivos As List(Of String), _
                            ByVal ImpresoraPorDefecto As String, _
                            ByVal TipoImpresoraPorDefecto As Integer, _
                            ByVal CantidadCopiasPorDefecto As Integer, _
                            ByVal MargenIzquierdoImpresora As Integer, _
                            ByVal ComandoDeCorteImpresora As String, _
                            ByVal SaltoDeLineaImpresora As Boolean, _
                            ByVal TrazaEncendida As Boolean, _
                            ByVal VersionBridge As String, _
                            ByVal SoportaActualizacionManual As Boolean, _
                            ByVal ModoInactivo As Boolean, _
                            ByVal ModoRecuperacionAnteErrores As Boolean)
End Interface
