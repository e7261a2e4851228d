Imports System.Text
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Threading
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports WelmeVo.Common.TAD.ColaAutomatica

''' <summary>
''' Wraps an accepted or opened TCP connection in an SslStream and runs the TLS handshake inside the
''' constructor, so a failed handshake throws before the object exists. It reuses the plain-text
''' base for state, locks, events and the received-data queue, but replaces sending, reading and
''' closing. Writes go through the encrypted stream as ASCII bytes. In place of the base's
''' asynchronous socket receive, a dedicated thread loops on blocking SslStream reads and feeds each
''' chunk to the shared queue until the peer closes or a read fails, then disconnects.
''' </summary>
Public Class ConexionSSL
    Inherits ConexionTextoPlano

    ''' <summary>
    ''' Passed to AuthenticateAsClient as the target host name; the server certificate is then
    ''' judged by CertificadoSSL.ValidarCertificado, given as the validation callback.
    ''' </summary>
    Private Const SSL_TARGETHOST As String = "Autoridad Certificadora Interna"

    Private _Certificado As CertificadoSSL
    Private _SSLStream As SslStream
    ''' <summary>
    ''' Set by Factory from the encryption type and handed unchanged to whichever handshake runs.
    ''' </summary>
    Private _VersionDeSSL As SslProtocols
    ''' <summary>
    ''' Reader thread created by EsperarDatosDelCliente; it stays Nothing until the connection is
    ''' started.
    ''' </summary>
    Private _thLeerDatosSSL As Thread

    Public Sub New(ByVal TcpConexion As TcpClient, ByVal FormateadorMsjes As FormateadorMensajes.absFormateadorMensajes, ByVal Certificado As CertificadoSSL, ByVal VersionDeSSL As SslProtocols, ByVal EsTCPServer As Boolean)
        MyBase.New(TcpConexion, FormateadorMsjes)
        _VersionDeSSL = VersionDeSSL
        _Certificado = Certificado
        ' As server, this side presents the certificate and demands one from the peer; as client,
        ' it offers its certificate to the server.
        If EsTCPServer Then
            ConstruirStreamSSLServer()
        Else
            ConstruirStreamSSLClient()
        End If
    End Sub

    Private Sub ConstruirStreamSSLClient()
        ' leaveInnerStreamOpen is False, so closing the SslStream in Desconectar also closes the
        ' underlying network stream.
        _SSLStream = New SslStream(_ClienteTCP.GetStream(), False, AddressOf CertificadoSSL.ValidarCertificado, Nothing)
        Dim certificadoCliente As New X509Certificate2(_Certificado.ObtenerCertificado())
        Dim coleccionCertificados As New X509Certificate2Collection()
        coleccionCertificados.Add(certificadoCliente)
        ' Blocks until the handshake ends, and any failure propagates out of the constructor; the
        ' final False skips the revocation check of the server certificate.
        _SSLStream.AuthenticateAsClient(SSL_TARGETHOST, coleccionCertificados, _VersionDeSSL, False)
    End Sub

    Private Sub ConstruirStreamSSLServer()
        Dim newstream As New SslStream(_ClienteTCP.GetStream(), False, AddressOf CertificadoSSL.ValidarCertificado, Nothing)
        Dim cert As X509Certificate = New X509Certificate2(_Certificado.ObtenerCertificado())
        ' The arguments require a client certificate and check revocation; the stream is not
        ' stored in _SSLStream until authentication has succeeded.
        newstream.AuthenticateAsServer(cert, True, _VersionDeSSL, True)
        _SSLStream = newstream
    End Sub

    Protected Overrides Sub Desconectar()

        SyncLock _LockDetener
            Try

                ' The encrypted stream is closed before the TCP client, and each reference is set
                ' to Nothing, so a repeated call skips both and raises ConexionCerrada only once.
                If Not IsNothing(_SSLStream) Then
                    _SSLStream.Close()
                    _SSLStream = Nothing
                End If

                If Not IsNothing(_ClienteTCP) Then
                    _ClienteTCP.Close()
                    _TiempoLibre = Now
                    _ClienteTCP = Nothing
                    DispararEvento_evtCambioEstadoConexion(_IdConexion, _DireccionIp, EstadoClienteConectado.ConexionCerrada)
                End If

                If Not IsNothing(_ColaDatosRecibidos) Then _ColaDatosRecibidos.Detener()

            Catch
            End Try
        End SyncLock

    End Sub

    Public Overrides Function EnviarMensaje(ByVal Mensaje As String) As Boolean

        SyncLock _LockDetener
            If _Detenido Then Throw New System.Exception("NO SE PUEDE ENVIAR MENSAJE EN CONEXION DETENIDA")

            Dim ret As Boolean = False

            Try

                If Not IsNothing(_FormateadorMensajes) Then _
                    Mensaje = _FormateadorMensajes.ParsingDatosAEnviar(Mensaje)

                SyncLock _LockTCPClient
                    If Not EstaConectado() Then Throw New System.Exception("EL CLIENTE YA NO ESTA CONECTADO")
                    ' The lock keeps writes from different threads from interleaving on the
                    ' stream.
                    WriteIn(_SSLStream, Mensaje)
                End SyncLock
                ret = True

            Catch ex As System.Exception
                LoguearErrorDeCliente("ERROR AL ENVIAR DATOS AL CLIENTE | ERROR=" & ex.Message)
            End Try

            Return ret
        End SyncLock

    End Function

    Private Sub WriteIn(ByVal Stream As SslStream, ByVal data As String)
        ' ASCII encoding turns each non-ASCII character into '?', so "año" goes out as the three
        ' bytes of "a?o".
        Dim byData As [Byte]() = System.Text.Encoding.ASCII.GetBytes(data)
        Stream.Write(byData, 0, byData.Length)
        byData = Nothing
    End Sub

    Protected Overrides Sub EsperarDatosDelCliente()
        SyncLock _LockDetener
            Try

                ' No asynchronous receive is armed here; one thread per connection runs the
                ' blocking read loop, and a thread found in any state other than Running is
                ' aborted and replaced by a fresh one.
                If _thLeerDatosSSL Is Nothing Then
                    _thLeerDatosSSL = New Thread(New ThreadStart(AddressOf LeerDatosSSL))
                    _thLeerDatosSSL.Start()
                Else
                    If _thLeerDatosSSL.ThreadState <> ThreadState.Running Then
                        _thLeerDatosSSL.Abort()
                        _thLeerDatosSSL = Nothing
                        _thLeerDatosSSL = New Thread(New ThreadStart(AddressOf LeerDatosSSL))
                        _thLeerDatosSSL.Start()
                    End If
                End If

            Catch ex As System.Exception
                If Not _Detenido Then Desconectar()
            End Try
        End SyncLock
    End Sub

    Private Sub LeerDatosSSL()

        Try
            Dim bytesRead As Integer
            Dim strDatos As String = ""

            Do
                ' Reset on each pass: if the client or buffer is gone, or Read throws, bytesRead
                ' stays 0 and the loop ends.
                bytesRead = 0

                If Not _ClienteTCP Is Nothing AndAlso Not _ClienteTCP.Client Is Nothing AndAlso Not _readBuffer Is Nothing Then
                    SyncLock _LockBufferRecibidos
                        Try
                            ' Blocks until the peer sends data; a return of 0 means the peer
                            ' closed the session, and swallowed exceptions end the loop the same
                            ' way.
                            bytesRead = _SSLStream.Read(_readBuffer, 0, _readBuffer.Length)
                        Catch
                        End Try

                        SyncLock _LockTCPClient
                            If bytesRead > 0 Then
                                ' Decoded while _LockBufferRecibidos is still held, because the
                                ' next Read refills the same _readBuffer.
                                strDatos = GetStringFromBytes(_readBuffer, bytesRead)
                                AgregarDatosAColaDatosRecibidos(strDatos)
                            End If
                        End SyncLock
                    End SyncLock
                End If
            Loop While bytesRead > 0

            ' When the loop ends the connection is closed, unless _Detenido is already set.
            If Not _Detenido Then Desconectar()

        Catch ex As System.Exception
            LoguearErrorDeCliente("ERROR AL LEER DATOS ENVIADOS POR EL CLIENTE | ERROR=" & ex.Message)
        End Try

    End Sub
End Class
