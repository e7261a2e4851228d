Imports System.Net.Sockets
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports WelmeVo.Common.TAD

''' <summary>
''' Holds one TCP connection to a peer and turns its byte stream into messages raised as events.
''' IniciarConexion moves it from the stopped state it is built in to running, starts the
''' received-data queue and arms an asynchronous socket receive. Each completed receive decodes the
''' chunk, passes it through the optional formatter into the queue and re-arms the next receive,
''' while a zero-byte or failed receive calls Desconectar. The queue hands elements to
''' ProcesoDatosRecibidos, which counts them and raises evtLlegoMensaje. _LockDetener guards state
''' changes, and nested locks on _LockTCPClient and _LockBufferRecibidos guard the socket and the
''' shared read buffer.
''' </summary>
Public Class ConexionTextoPlano
    Inherits absConexion

    Public Sub New(ByVal TcpConexion As TcpClient, ByVal FormateadorMsjes As FormateadorMensajes.absFormateadorMensajes)
        MyBase.New()

        _ClienteTCP = TcpConexion

        ' Address and port are captured once here and outlive the socket, so the event fired on
        ' disconnect can still report the peer.
        _DireccionIp = CType(_ClienteTCP.Client.RemoteEndPoint, IPEndPoint).Address.ToString()
        _PuertoOrigen = CType(_ClienteTCP.Client.RemoteEndPoint, IPEndPoint).Port

        _FormateadorMensajes = FormateadorMsjes
        _TmstConexion = Now
        _TiempoInactivo = Now
        ' Built stopped: EnviarMensaje throws until IniciarConexion has run.
        _Detenido = True
        _Cantidad = 0

        ConstruirColaDatosRecibidos()

    End Sub

    Public Overrides Sub IniciarConexion(ByVal IdConexion As Integer)

        SyncLock _LockDetener
            Try

                ' A second call finds _Detenido False and throws, but the Catch below only logs
                ' it, so the caller sees no error.
                If _Detenido Then

                    _Detenido = False
                    _IdConexion = IdConexion
                    _TmstConexion = Now
                    _TiempoInactivo = Now

                    If Not IsNothing(_ColaDatosRecibidos) Then _ColaDatosRecibidos.Iniciar()
                    EsperarDatosDelCliente()

                Else
                    Throw New System.Exception("CONEXION YA HABIA SIDO INICIADA")
                End If

            Catch ex As System.Exception
                LoguearErrorDeCliente("ERROR AL INICIAR CONEXION | ERROR=" & ex.Message)
            End Try
        End SyncLock
    End Sub

    Public Overrides Sub CerrarConexion()
        SyncLock _LockDetener
            ' Only a running connection is torn down; on a stopped one this does nothing.
            If Not _Detenido Then Desconectar()
        End SyncLock
    End Sub

    Protected Overridable Sub Desconectar()

        SyncLock _LockDetener
            Try


                ' Setting _ClienteTCP to Nothing makes a repeated call skip the close and raise
                ' ConexionCerrada only once; _TiempoLibre records the close time.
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
            ' Thrown before the Try, so a stopped connection raises to the caller, whereas
            ' formatting or socket failures below are logged and return False.
            If _Detenido Then Throw New System.Exception("NO SE PUEDE ENVIAR MENSAJE EN CONEXION DETENIDA")

            Dim ret As Boolean = False

            Try

                ' The formatter's output, not the original text, is what goes on the wire.
                If Not IsNothing(_FormateadorMensajes) Then Mensaje = _FormateadorMensajes.ParsingDatosAEnviar(Mensaje)

                SyncLock _LockTCPClient
                    If Not EstaConectado() Then Throw New System.Exception("EL CLIENTE YA NO ESTA CONECTADO")
                    _ClienteTCP.Client.Send(GetBytesFromString(Mensaje))
                End SyncLock
                ret = True

            Catch ex As System.Exception
                LoguearErrorDeCliente("ERROR AL ENVIAR DATOS AL CLIENTE | ERROR=" & ex.Message)
            End Try

            Return ret
        End SyncLock

    End Function

    Protected Overridable Sub EsperarDatosDelCliente()

        SyncLock _LockDetener
            If _Detenido Then Throw New System.Exception("NO SE PUEDE ESPERAR MENSAJES EN CONEXION DETENIDA")
            Try

                SyncLock _LockTCPClient
                    ' After each non-empty read the callback LeerDatos calls this method again, so
                    ' reads form a chain with one receive pending at a time. SyncLock is
                    ' reentrant, so that nested call does not block on the _LockDetener its own
                    ' thread already holds.
                    _ClienteTCP.Client.BeginReceive(_readBuffer, 0, READ_BUFFER_SIZE, SocketFlags.None, AddressOf LeerDatos, Nothing)
                End SyncLock

            Catch
                ' With no read pending the connection could not hear its peer, so it is closed.
                If Not _Detenido Then Desconectar()
            End Try
        End SyncLock

    End Sub

    Private Sub LeerDatos(ByVal ar As System.IAsyncResult)
        SyncLock _LockDetener

            Try
                Dim intBytesCount As Integer = LeerDatosDelBuffer(ar)
                ' A positive count means data arrived and the next receive is armed; zero means
                ' the peer closed or EndReceive failed, and the connection is closed.
                If intBytesCount > 0 Then
                    EsperarDatosDelCliente() 'VOLVER A ESPERAR MENSAJES
                Else
                    If Not _Detenido Then Desconectar()
                End If
            Catch ex As System.Exception
                LoguearErrorDeCliente("ERROR AL LEER DATOS ENVIADOS POR EL CLIENTE | ERROR=" & ex.Message)
            End Try

        End SyncLock
    End Sub

    Private Function LeerDatosDelBuffer(ByVal ar As System.IAsyncResult) As Integer

        SyncLock _LockDetener
            Dim strDatos As String = ""
            Dim intBytesCount As Integer

            If Not _ClienteTCP Is Nothing AndAlso Not _ClienteTCP.Client Is Nothing AndAlso Not _readBuffer Is Nothing Then

                Try

                    SyncLock _LockTCPClient
                        SyncLock _LockBufferRecibidos

                            Try
                                ' Exceptions from EndReceive are swallowed, leaving intBytesCount
                                ' at its default 0, which LeerDatos treats as a closed peer.
                                intBytesCount = _ClienteTCP.Client.EndReceive(ar)
                            Catch
                            End Try

                            ' Decoded under _LockBufferRecibidos because the shared _readBuffer is
                            ' refilled by the next receive; the queue is fed only after both locks
                            ' are released.
                            If intBytesCount > 0 Then strDatos = GetStringFromBytes(_readBuffer, intBytesCount)
                        End SyncLock
                    End SyncLock

                    If intBytesCount > 0 Then
                        AgregarDatosAColaDatosRecibidos(strDatos)
                    End If

                Catch ex As System.Exception
                    LoguearErrorDeCliente("ERROR AL LEER LOS DATOS ENVIADOS POR EL CLIENTE | ERROR=" & ex.Message)
                End Try
            End If

            Return intBytesCount

        End SyncLock

    End Function

    Protected Sub AgregarDatosAColaDatosRecibidos(ByVal strDatos As String)

        If Not IsNothing(_FormateadorMensajes) Then  'DEBO TENER FORMATEADOR MENSAJE
            ' PARA PROCESAR TODOS LOS ELEMENTOS DEL BUFFER

            Dim lista = _FormateadorMensajes.UnParsingDatosRecibidos(strDatos)
            ' The formatter splits one raw chunk into zero or more messages, and each is queued as
            ' its own element.
            For Each str As String In lista
                _ColaDatosRecibidos.AgregarElementoACola(str)
            Next
        Else
            ' Without a formatter the chunk is queued whole, so a message split across two reads
            ' arrives as two elements.
            _ColaDatosRecibidos.AgregarElementoACola(strDatos)
        End If

    End Sub

    Private Function ProcesoDatosRecibidos(ByVal strDatos As String) As Boolean Handles _ColaDatosRecibidos.evtElementoConsumidoDeCola

        Try
            ' Every consumed element, even an empty one, refreshes _TiempoInactivo, but only
            ' non-empty ones advance the counter: elements "A", "" and "B" raise two events, with
            ' counts 1 and 2.
            _TiempoInactivo = Now()

            If Len(strDatos) > 0 Then
                _Cantidad += 1
                DispararEvento_evtLlegoMensaje(_IdConexion, _DireccionIp, strDatos, _Cantidad)
            End If
        Catch

        Finally
            ' True goes back to the queue in every case, even when raising the event throws.
            ProcesoDatosRecibidos = True
        End Try

    End Function

End Class
