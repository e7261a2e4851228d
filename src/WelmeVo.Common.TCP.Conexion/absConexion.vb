Imports WelmeVo.Common.TCP.FormateadorMensajes
Imports WelmeVo.Common.TAD
Imports System.Net.Security

Public MustInherit Class absConexion

    ''' <summary>
    ''' EstaLibre multiplies this by 60 and compares it against a difference counted in seconds, so
    ''' the reuse wait is 120 seconds.
    ''' </summary>
    Private Const MINUTOS_TIEMPO_MAXIMO_REUTILIZAR_CONEXION As Integer = 2
    Protected Const READ_BUFFER_SIZE As Integer = 32767
    Private Const DEFAULT_INTERVALO_MILISEGUNDOS_CONSUMO_COLAS As Integer = 5
    Private Const DEFAULT_CANTIDAD_TOPE_COLAS As Integer = 5000
    Protected _MilisegundosConsumoColas As Integer = DEFAULT_INTERVALO_MILISEGUNDOS_CONSUMO_COLAS
    Protected _CantMaxEnColas As Integer = DEFAULT_CANTIDAD_TOPE_COLAS
    Protected _ClienteTCP As System.Net.Sockets.TcpClient
    Protected _FormateadorMensajes As absFormateadorMensajes
    ''' <summary>
    ''' In VB the array bound is the highest index, not the length, so this buffer holds
    ''' READ_BUFFER_SIZE + 1 = 32768 bytes.
    ''' </summary>
    Protected _readBuffer As Byte() = New Byte(READ_BUFFER_SIZE) {}
    Protected _Cantidad As Integer
    Protected _IdConexion As Integer
    Protected _TmstConexion As DateTime
    Protected _TiempoInactivo As DateTime
    Protected _TiempoLibre As DateTime
    Protected _DireccionIp As String
    Protected _PuertoOrigen As Integer
    ''' <summary>
    ''' Starts True, so EstaConectado reports False until a derived class clears this flag, even if
    ''' a socket already exists.
    ''' </summary>
    Protected _Detenido As Boolean = True
    ''' <summary>
    ''' WithEvents ties the Handles clause on LoguearErrorDeCliente to whatever queue this field
    ''' currently holds, so assigning a new queue rewires the handler automatically.
    ''' </summary>
    Protected WithEvents _ColaDatosRecibidos As ColaAutomatica
    Protected _LockTCPClient As New Object
    Protected _LockBufferRecibidos As New Object
    ''' <summary>
    ''' EstaConectado holds this lock while it reads _Detenido and _ClienteTCP, so both are checked
    ''' as one step against other threads that hold it.
    ''' </summary>
    Protected _LockDetener As New Object
    Public Enum EstadoClienteConectado
        ConexionEstablecida
        ConexionCerrada
    End Enum
    Public Enum TipoEncriptacion
        ''' <summary>
        ''' Only TextoPlano is numbered explicitly, and the protocol members follow it as 1 through
        ''' 5.
        ''' </summary>
        TextoPlano = 0
        SSLv2
        SSLv3
        TLSv1
        TLSv11
        TLSv12
    End Enum


    MustOverride Sub IniciarConexion(ByVal IdConexion As Integer)
    MustOverride Sub CerrarConexion()
    MustOverride Function EnviarMensaje(Mensaje As String) As Boolean
    ''' <summary>
    ''' The queue label is built from _IdConexion, _PuertoOrigen and the current time at the moment
    ''' of the call, so those fields must be set first. The False argument fills the parameter that
    ''' SetearConfiguracion passes as DesactivarMultiThreading.
    ''' </summary>
    Protected Sub ConstruirColaDatosRecibidos()
        _ColaDatosRecibidos = New ColaAutomatica
        _ColaDatosRecibidos.SetearConfiguracion("TEXTOPLANO " & _
                                                    _IdConexion & _
                                                    " - PUERTO ORIGEN " & _
                                                    _PuertoOrigen & _
                                                    " :" & _
                                                    Now.ToString,
                                                    False,
                                                    _MilisegundosConsumoColas,
                                                    _CantMaxEnColas)
    End Sub
    ''' <summary>
    ''' This only works once ConstruirColaDatosRecibidos has run. Called earlier, it returns at once
    ''' without storing anything, so a later construction still uses the defaults of 5 ms and 5000
    ''' items.
    ''' </summary>
    Public Sub SetearConfiguracion(ByVal DesactivarMultiThreading As Boolean, _
                                   ByVal MilisegundosConsumoColas As Integer, _
                                   ByVal CantMaxEnColas As Integer)

        ' A missing queue is not an error here, and the new values are dropped along with the
        ' call.
        If _ColaDatosRecibidos Is Nothing Then Return
        _MilisegundosConsumoColas = MilisegundosConsumoColas
        _CantMaxEnColas = CantMaxEnColas

        _ColaDatosRecibidos.SetearConfiguracion("TEXTOPLANO " & _
                                                    _IdConexion & _
                                                    " - PUERTO ORIGEN " & _
                                                    _PuertoOrigen & _
                                                    " :" & _
                                                    Now.ToString,
                                                    DesactivarMultiThreading,
                                                    _MilisegundosConsumoColas,
                                                    _CantMaxEnColas)
    End Sub

    Public ReadOnly Property TmstConexion As DateTime
        Get
            Return _TmstConexion
        End Get
    End Property
    Public ReadOnly Property TiempoInactivo As DateTime
        Get
            Return _TiempoInactivo
        End Get
    End Property

    Public ReadOnly Property IdConexion As Integer
        Get
            Return _IdConexion
        End Get
    End Property
    Public ReadOnly Property DireccionIp As String
        Get
            Return _DireccionIp
        End Get
    End Property
    Public ReadOnly Property PuertoOrigen As Integer
        Get
            Return _PuertoOrigen
        End Get
    End Property
    ''' <summary>
    ''' Any exception is caught and ignored, and the method then returns False. The Exit Function
    ''' paths also return False, because that is the function's default value.
    ''' </summary>
    Public Function EstaConectado() As Boolean
        Dim retBool As Boolean = False
        Try
            'SyncLock -> utilizamos el mecanismo de NET
            '            para evitar el acceso de mas
            '            de un proceso al mismo tiempo
            '            a un recurso de esta aplicacion.
            SyncLock _LockDetener
                If _Detenido Then
                    retBool = False
                    Exit Function
                End If

                If IsNothing(_ClienteTCP) Then
                    retBool = False
                    Exit Function
                End If
                ' Connected reflects the socket's state as of its last operation, so a peer that
                ' dropped silently can still read as True.
                retBool = _ClienteTCP.Connected
            End SyncLock 'sale del proceso y libera el recurso

        Catch
        End Try
        Return retBool
    End Function
    ''' <summary>
    ''' A connection counts as reusable only when it has no TcpClient and more than 120 seconds have
    ''' passed since _TiempoLibre. For example, 121 seconds gives True, while exactly 120 gives
    ''' False.
    ''' </summary>
    Public Function EstaLibre() As Boolean
        Dim RetBool As Boolean = False
        Try
            If IsNothing(_ClienteTCP) Then
                If DateDiff(DateInterval.Second,
                            _TiempoLibre, Date.Now) > MINUTOS_TIEMPO_MAXIMO_REUTILIZAR_CONEXION * 60 Then
                    RetBool = True
                End If
            End If
        Catch
        End Try
        Return RetBool
    End Function
    Protected Function GetBytesFromString(ByVal str As String) As Byte()
        ' The encoding is the ANSI code page of the current thread culture, so both peers must
        ' share that page. Characters the page cannot represent are not kept as sent.
        Return Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetBytes(str)
    End Function
    Protected Function GetStringFromBytes(ByVal b() As Byte, ByVal len As Integer) As String
        ' This decodes bytes 0 to len - 1 of b with the same code page that GetBytesFromString
        ' uses.
        Return New String(Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetChars(b, 0, len))
    End Function
    Public Event evtLlegoMensaje(ByVal IdConexion As Integer, ByVal DireccionIp As String, ByVal Datos As String, ByVal Cantidad As Integer)
    Public Event evtCambioEstadoConexion(ByVal IdConexion As Integer, ByVal DireccionIp As String, ByVal Estado As EstadoClienteConectado)
    Public Event evtOcurrioError(ByVal IdConexion As Integer, ByVal DireccionIp As String, ByVal MensajeDeError As String)

    ''' <summary>
    ''' VB lets only the declaring class raise an event, so derived connection classes raise the
    ''' three events through these protected wrappers.
    ''' </summary>
    Protected Sub DispararEvento_evtCambioEstadoConexion(ByVal IdConexion As Integer,
                                                         ByVal DireccionIp As String,
                                                         ByVal Estado As EstadoClienteConectado)
        RaiseEvent evtCambioEstadoConexion(IdConexion, DireccionIp, Estado)
    End Sub
    Protected Sub DispararEvento_evtLlegoMensaje(ByVal IdConexion As Integer,
                                                 ByVal DireccionIp As String,
                                                 ByVal Datos As String,
                                                 ByVal Cantidad As Integer)
        RaiseEvent evtLlegoMensaje(IdConexion, DireccionIp, Datos, Cantidad)
    End Sub
    Protected Sub DispararEvento_evtOcurrioError(ByVal IdConexion As Integer,
                                                 ByVal DireccionIp As String,
                                                 ByVal MensajeDeError As String)
        RaiseEvent evtOcurrioError(IdConexion, DireccionIp, MensajeDeError)
    End Sub
    ''' <summary>
    ''' Errors reported by the received-data queue are re-raised as this connection's own
    ''' evtOcurrioError, tagged with its id and IP.
    ''' </summary>
    Protected Sub LoguearErrorDeCliente(ByVal Mensaje As String) Handles _ColaDatosRecibidos.evtOcurrioErrorEnCola
        RaiseEvent evtOcurrioError(_IdConexion, _DireccionIp, Mensaje)
    End Sub
    ''' <summary>
    ''' This returns 0 before the queue exists, and otherwise reports the queue's own pending count.
    ''' </summary>
    Public Function CantPendiente() As Integer
        If _ColaDatosRecibidos Is Nothing Then Return 0
        Return _ColaDatosRecibidos.CantidadPendienteEnCola()
    End Function
    
End Class
Public Class CertificadoSSL
    Private Const CERTIFICADO_SSL_POR_DEFECTO As String =
"3082023C308201A5020101300D06092A864886F70D0101040500306E310C300A" &
"060355040A13034E4144310B3009060355040B130254493119301706092A8648" &
"86F70D010901160A706D406E61642E636F6D310D300B060355040713044D6465" &
"6F310D300B060355040813044D64656F310B3009060355040613025559310B30" &
"0906035504031302706D301E170D3134313230313134353334385A170D323431" &
"3132383134353334385A305F310B3009060355040613025559310D300B060355" &
"040813044D64656F310C300A060355040A13034E4144310B3009060355040B13" &
"025449310B300906035504031302706D3119301706092A864886F70D01090116" &
"0A706D406E61642E636F6D30819F300D06092A864886F70D010101050003818D" &
"0030818902818100AC5C20DEE30D0CE8BE8BB6F3151F0C63192B0DA1E0884F71" &
"8601FE973AC86CFC4CAEFD1B865C8CE7E77C37829290A1DC783C43A3D624FD0A" &
"2D77B36298B15DF0A32D699B91697EFB4794C98FE99515806DEF4843F1D552EB" &
"A72771B527A5F9DB286E69E5D79A99D75030B425083799B752A539339816756D" &
"0CBE69531BE3BAFD0203010001300D06092A864886F70D010104050003818100" &
"75E311340C7ADC3839A8EC1358B25BE1137CB1BE64EB55B8976E4F379C4E4B5F" &
"1C7FF2B321FF7CC62738DA0EDB52E9D524EA7B4C85FF5BEB52B3F1A4A5749E11" &
"6B97B5442B9F0AF30D3716F23AD253B071C0D6083954666EABF01F8BA6AD30AA" &
"118593856A384762EA7E030CBA7D1870C55D90B131D44F47973190E95929731E"

    ''' <summary>
    ''' This holds the certificate as hexadecimal text. It is turned back into bytes only when
    ''' ObtenerCertificado is called.
    ''' </summary>
    Private _CertificadoSSLHexadecimal As String

    ''' <summary>
    ''' The private constructor means instances can only be obtained through FromHex or FromFilePFX.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function FromHex(CertificadoHex As String) As CertificadoSSL
        Dim _Inst As New CertificadoSSL
        ' In VB, comparing Nothing with "" gives True, so both a null and an empty argument fall
        ' back to the built-in default.
        If CertificadoHex = "" Then
            _Inst._CertificadoSSLHexadecimal = CERTIFICADO_SSL_POR_DEFECTO
        Else
            _Inst._CertificadoSSLHexadecimal = CertificadoHex
        End If

        Return _Inst
    End Function
    Public Shared Function FromFilePFX(Path As String) As CertificadoSSL
        ' The whole file is read and hex-encoded. A zero-byte file therefore becomes "" and
        ' silently yields the default certificate.
        Return FromHex(ByteToHex(IO.File.ReadAllBytes(Path)))
    End Function
    Public Function ObtenerCertificado() As Byte()
        ' The hex is decoded again on every call, so each caller receives a new array.
        Return HexToByte(_CertificadoSSLHexadecimal)
    End Function

    Private Shared Function ByteToHex(ByVal bytes As Byte()) As String
        Dim sb As New System.Text.StringBuilder(bytes.Length * 2)
        For Each b As Byte In bytes
            ' Hex returns uppercase digits without padding, so the padding keeps two characters
            ' per byte. For example, byte 10 becomes "A" and then "0A".
            sb.Append(Hex(b).PadLeft(2, "0"c))
        Next
        Return sb.ToString()
    End Function
    Private Shared Function HexToByte(ByVal strHex As String) As Byte()
        Dim intLen As Integer = strHex.Length
        ' The output has one byte for every two hex characters. For example, "0AFF" gives a
        ' two-byte array holding {10, 255}.
        Dim bytOutput(intLen \ 2 - 1) As Byte
        For intIdx As Integer = 0 To intLen - 1 Step 2
            bytOutput(intIdx \ 2) = Convert.ToByte(strHex.Substring(intIdx, 2), 16)
        Next
        Return bytOutput
    End Function
    ''' <summary>
    ''' Any serialization failure is caught and returned as Nothing instead of an exception.
    ''' </summary>
    Private Shared Function ObjectToByteArray(_Object As Object) As Byte()
        Try
            Dim _MemoryStream As New IO.MemoryStream()
            Dim _BinaryFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            _BinaryFormatter.Serialize(_MemoryStream, _Object)
            Return _MemoryStream.ToArray()
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Any deserialization failure, including a malformed stream, gives Nothing.
    ''' </summary>
    Private Shared Function ByteArrayToObject(_Bytes As Byte()) As Object
        Try
            Dim _MemoryStream As New IO.MemoryStream(_Bytes)
            Dim _BinaryFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Return _BinaryFormatter.Deserialize(_MemoryStream)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The parameters match RemoteCertificateValidationCallback, so this shared method can be
    ''' handed to SslStream as its certificate check.
    ''' </summary>
    Public Shared Function ValidarCertificado(ByVal sender As Object,
                                    ByVal certificate As Security.Cryptography.X509Certificates.X509Certificate,
                                    ByVal chain As Security.Cryptography.X509Certificates.X509Chain,
                                    ByVal policyErrors As System.Net.Security.SslPolicyErrors) As Boolean

        ' Only a certificate without policy errors is accepted: a trusted chain, in date and,
        ' on the client side, issued to the host name it authenticates (SSL_TARGETHOST).
        Return policyErrors = SslPolicyErrors.None

    End Function
End Class
