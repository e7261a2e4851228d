Imports System.Net.Sockets

''' <summary>
''' Maps the integer encryption type to a connection object. Plain text gives ConexionTextoPlano,
''' and each SSL or TLS type gives ConexionSSL with the protocol that type implies, doing the
''' handshake as server or client according to EsTCPServer. The certificate is used only by the SSL
''' branches.
''' </summary>
Public Class Factory

    Public Function ConstruirConexion(ByVal ClienteTCP As TcpClient, _
                                ByVal FormateadorMensajes As FormateadorMensajes.absFormateadorMensajes, _
                                ByVal TipoDeEncriptacion As Integer, _
                                ByVal Certificado As CertificadoSSL, _
                                ByVal EsTCPServer As Boolean) As absConexion

        Select Case TipoDeEncriptacion
            Case absConexion.TipoEncriptacion.TextoPlano
                Return New ConexionTextoPlano(ClienteTCP, FormateadorMensajes)
            Case absConexion.TipoEncriptacion.SSLv2
                ' SSL 2.0 and 3.0 are broken: types 1 and 2 take the system's default protocols (TLS).
                Return New ConexionSSL(ClienteTCP, FormateadorMensajes, Certificado, Authentication.SslProtocols.None, EsTCPServer)
            Case absConexion.TipoEncriptacion.SSLv3
                Return New ConexionSSL(ClienteTCP, FormateadorMensajes, Certificado, Authentication.SslProtocols.None, EsTCPServer)
            ' Each TLS type pins a single protocol version, so the handshake fails if the peer
            ' cannot use that version.
            Case absConexion.TipoEncriptacion.TLSv1
                Return New ConexionSSL(ClienteTCP, FormateadorMensajes, Certificado, Authentication.SslProtocols.Tls, EsTCPServer)
            Case absConexion.TipoEncriptacion.TLSv11
                Return New ConexionSSL(ClienteTCP, FormateadorMensajes, Certificado, Authentication.SslProtocols.Tls11, EsTCPServer)
            Case absConexion.TipoEncriptacion.TLSv12
                Return New ConexionSSL(ClienteTCP, FormateadorMensajes, Certificado, Authentication.SslProtocols.Tls12, EsTCPServer)
            ' Any unmapped value throws; for 99 the message reads "TIPO DE ENCRIPTACION 99 NO
            ' IMPLEMENTADA".
            Case Else
                Throw New System.Exception("TIPO DE ENCRIPTACION " & TipoDeEncriptacion & " NO IMPLEMENTADA")
        End Select

    End Function

End Class
