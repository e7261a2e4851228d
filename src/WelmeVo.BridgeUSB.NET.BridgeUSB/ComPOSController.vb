' Manages serial links to POS devices by port number. Ports are opened and registered in a shared
' list, and outgoing text is framed between STX and ETX characters. The first complete frame of
' each read is taken on the port's DataReceived thread and pushed into a locked queue. A 200 ms
' timer drains that queue one message per tick and raises RecibiDatos with the port number and
' text, so listeners run on the timer's thread, not the port's. The single instance comes from
' GetInstance, whose construction configures log4net and starts the timer. Conectar must succeed
' for a port before EnviarDatos or EstaConectado can find it.
Imports System.Threading
Imports System.Threading.Timer
Imports System.IO.Ports
Imports System.Text
Imports log4net

Friend Class ComPOSController

    Private Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

#Region "EVENTOS"

    Public Event RecibiDatos(ByVal Puerto As Short, ByVal strDatosRecibidos As String)

#End Region

#Region "ATRIBUTOS DE CLASE"
    ''' <summary>
    ''' Queue entry pairing the numeric port a frame arrived on with the frame text, so the timer
    ''' can report both together.
    ''' </summary>
    Private Class DatoEnCola
        Public Puerto As Short
        Public Mensaje As String
    End Class

    ''' <summary>
    ''' Created lazily by GetInstance; every caller shares this one controller, its port list and
    ''' its queue.
    ''' </summary>
    Private Shared instance As ComPOSController

    Const SEGUNDOS_TIMEOUT_COMPLETAR_MENSAJE As Integer = 2
    Const PREFIJO_NOMBRE_PUERTO As String = "COM"
    Const PREFIJO_LLAVE_INICIO As String = "<"
    Const PREFIJO_LLAVE_FIN As String = ">"
    ''' <summary>
    ''' STX and ETX framing characters: EnviarDatos wraps outgoing text in them and RecibirDatos
    ''' keeps only the text between them.
    ''' </summary>
    Const SEPARADOR_INICIO_MENSAJE As String = Chr(2)
    Const SEPARADOR_FIN_MENSAJE As String = Chr(3)

    ''' <summary>
    ''' Open ports, matched by names such as "COM3". Every add, remove and lookup locks the list
    ''' itself, because DataReceived handlers and callers run on different threads.
    ''' </summary>
    Private ListaPuertos As New Generic.List(Of System.IO.Ports.SerialPort)

    ''' <summary>
    ''' Non-generic queue of DatoEnCola, filled by RecibirDatos and drained by the timer; every
    ''' Enqueue, Count and Dequeue happens under a lock on it.
    ''' </summary>
    Private ColaDatosRecibidos As New Queue
    Private WithEvents tmrEnvioColaRecibido As New Timers.Timer

    Const INTERVALO_MILISEGUNDOS_CONSUMIR_COLA_RECEPCION As Integer = 200
    ''' <summary>
    ''' Set while a tick is consuming the queue, so an Elapsed raised during a slow RecibiDatos
    ''' handler returns at once instead of starting a second consumer.
    ''' </summary>
    Private EnvioColaEnEjecucion As Boolean

    Private _TrazaEncendida As Boolean = False

#End Region

#Region "PATRON SINGLETON"
    ''' <summary>
    ''' Private, so instances come only from GetInstance. The timer starts here, so queued messages
    ''' begin flowing with no further call.
    ''' </summary>
    Private Sub New()
        ' Inicializo el loggeador de errores.
        log4net.Config.XmlConfigurator.Configure()
        tmrEnvioColaRecibido.Interval = INTERVALO_MILISEGUNDOS_CONSUMIR_COLA_RECEPCION
        Iniciar()
    End Sub

    Public Shared Function GetInstance() As ComPOSController

        If instance Is Nothing Then
            instance = New ComPOSController
        End If

        Return instance
    End Function
#End Region

#Region "METODOS_PUBLICOS"

    ''' <summary>
    ''' Permite encender la traza
    ''' </summary>
    ''' <param name="Encendida">True o False</param>
    Public Sub SetTrazaEncendida(ByVal Encendida As Boolean)
        _TrazaEncendida = Encendida
    End Sub

    ''' <summary>
    ''' On any open failure, Desconectar also unregisters and disposes the port before the exception
    ''' is rethrown to the caller.
    ''' </summary>
    Public Sub Conectar(ByVal Puerto As Short)
        Try
            AbrirPuerto(Puerto)
        Catch ex As Exception
            Desconectar(Puerto)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Reuses a registered SerialPort with the same name if there is one, otherwise creates one. It
    ''' then sets 115200 baud, no parity, one stop bit and no handshake, with 1024-byte buffers; the
    ''' device must use matching settings.
    ''' </summary>
    Private Sub AbrirPuerto(ByVal Puerto As Short)

        Dim oSerialPort As SerialPort = Nothing

        Try

            oSerialPort = ObtenerSPort(Puerto)

            If IsNothing(oSerialPort) Then
                oSerialPort = New SerialPort
            End If

            oSerialPort.PortName = PuertoNumericoANombrePuerto(Puerto)
            oSerialPort.BaudRate = 115200
            oSerialPort.StopBits = IO.Ports.StopBits.One
            oSerialPort.Parity = IO.Ports.Parity.None
            oSerialPort.ReadBufferSize = 1024
            oSerialPort.WriteBufferSize = 1024
            oSerialPort.Handshake = IO.Ports.Handshake.None

            oSerialPort.Open()

            ' Registration and the DataReceived handler are added only after Open reports the port
            ' as open.
            If oSerialPort.IsOpen Then
                SyncLock ListaPuertos
                    ListaPuertos.Add(oSerialPort)
                End SyncLock
                AddHandler oSerialPort.DataReceived, AddressOf RecibirDatos
            Else
                Throw New Exception("ERROR al Abrir Puerto " & Puerto)
            End If

        Catch ex As Exception
            LoguearError(ex, "****************  Error al abrir Puerto serial *******************")
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Stops delivery of queued messages only; frames keep being read and queued while the timer is
    ''' stopped.
    ''' </summary>
    Friend Sub Detener()
        tmrEnvioColaRecibido.Stop()
    End Sub

    Friend Sub Iniciar()
        tmrEnvioColaRecibido.Start()
    End Sub

    Public Sub Desconectar(ByVal Puerto As Short)
        CerrarPuerto(Puerto)
    End Sub

    ''' <summary>
    ''' Unhooks, unregisters, closes and disposes the port, and logs errors instead of throwing
    ''' them. If no port is registered under that number, the RemoveHandler line fails on Nothing,
    ''' the error is logged and the Finally has nothing to dispose.
    ''' </summary>
    Private Sub CerrarPuerto(ByVal Puerto As Short)
        Dim oSerialPort As SerialPort = Nothing
        Dim StrResultado As String
        Try

            oSerialPort = ObtenerSPort(Puerto)
            RemoveHandler oSerialPort.DataReceived, AddressOf RecibirDatos

            SyncLock ListaPuertos
                ListaPuertos.Remove(oSerialPort)
            End SyncLock

            If oSerialPort.IsOpen Then
                oSerialPort.Close()
                Thread.Sleep(100)
            End If
        Catch ex As Exception
            StrResultado = ex.GetBaseException.Message
            LoguearError(ex, "*********** Error al cerrar Puerto serial ***************************")
        Finally
            Try
                If Not IsNothing(oSerialPort) Then oSerialPort.Dispose()
                oSerialPort = Nothing
            Catch ex As Exception
                LoguearError(ex, "*********** Error al cerrar Puerto serial en Finally ***************")
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' If no port is registered, the text is silently dropped unless RequiereRespuesta is True, in
    ''' which case an exception reports that the POS is not connected.
    ''' </summary>
    Friend Sub EnviarDatos(ByVal Puerto As Short, ByVal Cadena As String, ByVal RequiereRespuesta As Boolean)

        Dim oSerialPort As SerialPort = ObtenerSPort(Puerto)

        If Not IsNothing(oSerialPort) Then
            ' For Cadena "ABC", the bytes written are STX, A, B, C and ETX, encoded with the ANSI
            ' code page.
            Cadena = SEPARADOR_INICIO_MENSAJE & Cadena & SEPARADOR_FIN_MENSAJE
            EscribirTextoPuerto(oSerialPort, Cadena)
        Else
            If RequiereRespuesta Then
                Throw New Exception("POS no está conectado!")
            End If
        End If

    End Sub

    ''' <summary>
    ''' For an unregistered port, ObtenerSPort returns Nothing; the exception from reading IsOpen is
    ''' caught and reported as False.
    ''' </summary>
    Friend Function EstaConectado(ByVal Puerto As Short) As Boolean
        Try
            Dim sp As SerialPort = Me.ObtenerSPort(Puerto)
            Return sp.IsOpen
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on the SerialPort's event thread for each DataReceived. If no ETX has arrived yet, it
    ''' keeps polling every 10 ms for about 2 seconds before giving up on completing the frame.
    ''' </summary>
    Private Sub RecibirDatos(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim sp As SerialPort = TryCast(sender, SerialPort)
        If IsNothing(sp) Then Return
        ' A port named "COM3" becomes 3; a result of 0 later stops the frame from being queued.
        Dim Puerto As Short = NombrePuertoAPuertoNumerico(sp.PortName)
        Dim StrMensaje As String = ""
        Dim strSerial As String = ""
        Try

            If sp.BytesToRead > 0 Then
                strSerial = LeerTextoPuerto(sp)
                Dim MarcaTiempo As Date = Now         'Guardamos la hora de inicio. Esto nos servirá para comprobar que no entramos en un bucle infinito
                Dim PosInicioMensaje = strSerial.IndexOf(SEPARADOR_INICIO_MENSAJE)
                ' With no STX, PosInicioMensaje is -1 and the ETX search starts at index 0; such
                ' text is rejected below anyway.
                Dim PosFinMensaje = strSerial.IndexOf(SEPARADOR_FIN_MENSAJE, PosInicioMensaje + 1)

                'Comprobamos que el mensaje esté completo
                While PosFinMensaje < 0
                    ' When time runs out, PosFinMensaje stays -1, the partial text is discarded
                    ' and nothing is queued.
                    If (Now - MarcaTiempo).TotalMilliseconds > 2000 Then 'Controlamos que no pasen más de 2 segundos en este bucle
                        Exit While
                    End If
                    Thread.Sleep(10)                        'Les damos tiempo a que lleguen dades del puerto (10 milisegundos)
                    If sp.BytesToRead > 0 Then strSerial &= LeerTextoPuerto(sp)          ' Si hay bytes disponibles los leemos
                    PosFinMensaje = strSerial.IndexOf(SEPARADOR_FIN_MENSAJE, PosInicioMensaje + 1)
                End While

                ' Only the text between the first STX and the first ETX after it is kept;
                ' anything before, after or in a second frame of the same read is discarded.
                ' "xx<STX>ABC<ETX><STX>D" and "xx<ETX><STX>ABC<ETX>" queue only "ABC", and an
                ' empty frame is never queued.
                If (PosInicioMensaje >= 0) AndAlso (Not (PosFinMensaje < 0)) Then
                    StrMensaje = strSerial.Substring(PosInicioMensaje + 1, PosFinMensaje - PosInicioMensaje - 1)
                End If

                If StrMensaje <> "" Then

                    If Puerto <> 0 And StrMensaje <> "" Then
                        ' Si hay un puerto valido y hay un mensaje
                        AgregarMensajeACola(Puerto, StrMensaje)
                    End If

                End If

            End If

        Catch ex As Exception
            LoguearError(ex, "*********** Error al recibir datos del Puerto serial ***************")
        End Try

    End Sub

#End Region

#Region "METODOS_PRIVADOS"

    Private Sub AgregarMensajeACola(ByVal Puerto As Short, ByVal Mensaje As String)
        Dim Dato As New DatoEnCola
        Dato.Puerto = Puerto
        Dato.Mensaje = Mensaje
        SyncLock ColaDatosRecibidos
            ColaDatosRecibidos.Enqueue(Dato)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Dequeues at most one entry per call under the queue lock and raises RecibiDatos outside it,
    ''' so a slow handler does not block RecibirDatos from enqueuing. Entries whose text is Nothing
    ''' or empty are dropped.
    ''' </summary>
    Private Sub ConsumirMensajeDeCola()
        Dim Dato As New DatoEnCola
        SyncLock Dato
            Dato = Nothing
            SyncLock ColaDatosRecibidos
                If ColaDatosRecibidos.Count > 0 Then
                    Dato = ColaDatosRecibidos.Dequeue
                End If
            End SyncLock

            If Not IsNothing(Dato) Then

                If Not IsNothing(Dato.Mensaje) Then

                    If Dato.Mensaje.Length > 0 Then
                        RaiseEvent RecibiDatos(Dato.Puerto, Dato.Mensaje)
                    End If

                End If

            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Ticks come every 200 ms, so a backlog drains at about five messages per second. The flag is
    ''' tested and set under the queue lock, and it is cleared in Finally so a failing handler does
    ''' not block later ticks.
    ''' </summary>
    Private Sub tmrEnvioColaRecibido_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles tmrEnvioColaRecibido.Elapsed
        SyncLock ColaDatosRecibidos
            If EnvioColaEnEjecucion Then
                Exit Sub
            End If
            EnvioColaEnEjecucion = True
        End SyncLock

        Try
            ConsumirMensajeDeCola()
        Catch ex As Exception
            Throw ex
        Finally
            EnvioColaEnEjecucion = False
        End Try
    End Sub

    ''' <summary>
    ''' Removes Nothing entries from the list and logs how many there were. It then returns the
    ''' first port whose PortName equals "COM" plus the number, or Nothing.
    ''' </summary>
    Private Function ObtenerSPort(ByVal Puerto As Short) As SerialPort
        Dim nomPuerto As String = PuertoNumericoANombrePuerto(Puerto)
        Dim oSerialPort As SerialPort = Nothing
        SyncLock ListaPuertos
            Dim n As Integer = ListaPuertos.RemoveAll(Function(ByVal sp As SerialPort) IsNothing(sp))
            If n > 0 Then
                LoguearError(New Exception("*********   LISTA DE PUERTOS QUEDA CON " & n & " ELEMENTOS NULOS  ************ "), "ERROR ESPERADO ELEMENTOS NULOS")
            End If
            oSerialPort = ListaPuertos.Where(Function(ByVal sp As System.IO.Ports.SerialPort) sp.PortName = nomPuerto).FirstOrDefault
        End SyncLock
        Return oSerialPort
    End Function

#End Region

#Region "METODOS_AUXILIARES"
    ''' <summary>
    ''' For "&lt;COM3&gt;ABC", the zero-based index of "&lt;COM" is 0, and +5 gives 5, the one-based
    ''' position of the digit for Mid. The "&gt;" found at index 5 gives PosFin 6, so Puerto becomes
    ''' 3 and Mensaje becomes "ABC".
    ''' </summary>
    Private Sub ExtraerPrefijoPuertoDelMensaje(ByRef Puerto As Short, ByRef Mensaje As String)
        Dim PosInicio As Integer = Mensaje.IndexOf(PREFIJO_LLAVE_INICIO & PREFIJO_NOMBRE_PUERTO)
        If PosInicio = -1 Then Exit Sub
        PosInicio = PosInicio + 5
        Dim PosFin As Integer = Mensaje.IndexOf(PREFIJO_LLAVE_FIN, PosInicio)
        If PosFin = -1 Then Exit Sub
        PosFin = PosFin + 1
        Puerto = Mid(Mensaje, PosInicio, PosFin - PosInicio)
        Mensaje = Mid(Mensaje, PosFin + 1)
    End Sub

    ''' <summary>
    ''' For port 3 and "ABC", returns "&lt;COM3&gt;ABC", the form ExtraerPrefijoPuertoDelMensaje
    ''' parses back.
    ''' </summary>
    Private Function AgregarPrefijoPuertoAlMensaje(ByVal Puerto As Short, ByVal Mensaje As String) As String
        Dim NombrePuerto As String = PuertoNumericoANombrePuerto(Puerto)
        Return PREFIJO_LLAVE_INICIO & NombrePuerto & PREFIJO_LLAVE_FIN & Mensaje
    End Function

    ''' <summary>
    ''' Upper-cases the name, removes "COM" and converts the rest to Short implicitly, so "com12"
    ''' gives 12; a rest that is not numeric makes the conversion throw.
    ''' </summary>
    Private Function NombrePuertoAPuertoNumerico(ByVal NomPuerto As String) As Short
        Return NomPuerto.ToUpper.Replace(PREFIJO_NOMBRE_PUERTO, "").Trim
    End Function

    Private Function PuertoNumericoANombrePuerto(ByVal Puerto As Short) As String
        Return PREFIJO_NOMBRE_PUERTO & Puerto
    End Function

    ''' <summary>
    ''' Buffer(n) declares indices 0 to n, one byte more than is read, so the last byte stays 0 and
    ''' ConvertirByteAString drops it. With 5 bytes available, 6 are decoded and the last character
    ''' is removed.
    ''' </summary>
    Private Function LeerTextoPuerto(ByVal oSPort As SerialPort) As String
        Dim BytesDisponibles As Integer = oSPort.BytesToRead
        Dim Buffer(BytesDisponibles) As Byte
        oSPort.Read(Buffer, 0, BytesDisponibles)

        Dim strResultado As String = ConvertirByteAString(Buffer)

        If _TrazaEncendida Then
            LoguearTraza("RECIBO SERIAL: " & strResultado)
        End If

        Return strResultado

    End Function

    Private Sub EscribirTextoPuerto(ByVal oSPort As SerialPort, ByVal Cadena As String)
        If _TrazaEncendida Then
            LoguearTraza("ENVIO SERIAL: " & Cadena)
        End If
        Dim Datos() As Byte = ConvertirStringAByte(Cadena)
        oSPort.Write(Datos, 0, Datos.Length)
    End Sub

    ''' <summary>
    ''' Both conversions use the current culture's ANSI code page, so outgoing and incoming text use
    ''' the same encoding on a given machine.
    ''' </summary>
    Private Function ConvertirStringAByte(ByVal str As String) As Byte()
        Return Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetBytes(str)
    End Function

    Private Function ConvertirByteAString(ByVal b As Byte()) As String
        Dim Resultado As String
        Resultado = New String(Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetChars(b))

        ' Trims only when the final byte is 0, which the extra buffer slot in LeerTextoPuerto
        ' provides.
        If b(b.Length - 1) = 0 Then
            Resultado = Left(Resultado, Len(Resultado) - 1)
        End If

        Return Resultado

    End Function
#End Region

#Region "LOGGUING"

    Private Sub LoguearError(ex As Exception, StrMensaje As String)
        log.Error(StrMensaje, ex)
    End Sub

    Private Sub LoguearTraza(StrMensaje As String)
        log.Info(StrMensaje)
    End Sub

#End Region

End Class
