' Declares the contract of a TCP server that accepts client connections, optionally over SSL/TLS,
' splits incoming text with one of several framing schemes, and reports activity through events
' keyed by a connection id. Callers set the certificate and framing through the Set methods, start
' the server, exchange messages by connection id, and then stop it.
Imports WelmeVo.Common.TCP.Conexion

Public Interface ITransActTCPServer

#Region "ENUMS"

    ''' <summary>
    ''' In the implementing server, every value except TextoPlano requires a certificate to be set
    ''' before connections arrive.
    ''' </summary>
    Enum TipoEncriptacion
        TextoPlano = 0
        SSLv2 = 1
        SSLv3 = 2
        TLSv1 = 3
        TLSv11 = 4
        TLSv12 = 5
    End Enum

    ''' <summary>
    ''' Selects how message boundaries are found. SinMetaData needs no setter. Each other value
    ''' needs the matching SetMetaData call.
    ''' </summary>
    Enum TipoMetaDataMensajes
        SinMetaData = 0
        SeparadorInicio_SeparadorFin = 1
        SeparadorInicio_Largo = 2
    End Enum

    Enum EstadoClienteConectado
        ConexionEstablecida = 0
        ConexionCerrada = 1
    End Enum

#End Region

#Region "DTO"

    ''' <summary>
    ''' Describes one pooled connection as listed by ListaClientesConectados.
    ''' </summary>
    Class DTOTCPServerClienteConectado
        Property DireccionIP As String
        Property IdConexion As Integer
        Property PuertoOrigen As Integer
        Property Conectado As Boolean
        Property TmstConexion As DateTime
        Property TiempoInactivo As DateTime
    End Class

#End Region

#Region "EVENTOS"

    'Se lanza cuando algun cliente conectado cambia de estado (conectado/desconectado)
    Event evtClienteConectado_CambioEstado(ByVal IdConexion As Integer, _
                                           ByVal DireccionIp As String, _
                                           ByVal Estado As EstadoClienteConectado)

    'Se lanza cuando llega un mensaje de un cliente
    Event evtLlegoMensajeDeCliente(ByVal IdConexion As Integer, _
                                   ByVal DireccionIp As String, _
                                   ByVal Mensaje As String, _
                                   ByVal Cantidad As Integer)

    'Se lanza cuando ocurre un error
    Event evtOcurrioError(ByVal IdConexion As Integer, _
                          ByVal DireccionIp As String, _
                          ByVal MensajeDeError As String)
#End Region

    Sub IniciarServidor()

    Sub DetenerServidor()

    Function ListaClientesConectados() As List(Of DTOTCPServerClienteConectado)

    Function EstaConectadoCliente(ByVal IdConexion As Integer) As Boolean

    Sub CerrarleConexionACliente(ByVal IdConexion As Integer)

    ''' <summary>
    ''' The Boolean comes from the client pool's send. The implementing server throws instead of
    ''' returning when it is stopped.
    ''' </summary>
    Function EnviarMensajeACliente(ByVal IdConexion As Integer, ByVal Mensaje As String) As Boolean

    Sub SetCertificadoFromHex(ByVal HexCertificado As String)

    Sub SetCertificadoFromFilePFX(ByVal Path As String)

    ''' <summary>
    ''' Only valid when the framing type is SeparadorInicio_SeparadorFin. The implementing server
    ''' throws otherwise.
    ''' </summary>
    Sub SetMetaDataSeparadorInicioYFin(ByVal SeparadorInicioMensaje As String, _
                                       ByVal SeparadorFinMensaje As String)

    ''' <summary>
    ''' Only valid when the framing type is SeparadorInicio_Largo. CantCaracteresLargo is handed
    ''' unchanged to the length-based formatter.
    ''' </summary>
    Sub SetMetaDataSeparadorInicioYLargo(ByVal SeparadorInicioMensaje As String, _
                                         ByVal CantCaracteresLargo As Integer)

    ''' <summary>
    ''' Total of queued connection requests plus whatever the client pool reports as pending.
    ''' </summary>
    Function CantPendiente() As Integer

End Interface
