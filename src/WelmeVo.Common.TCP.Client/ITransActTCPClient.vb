''' <summary>
''' Configuration is write-only through this interface. Address, port, certificate and framing
''' can only be set, and ConexionDireccionIP and ConexionPuerto are the only members that read
''' an endpoint back.
''' </summary>
Public Interface ITransActTCPClient
    ''' <summary>
    ''' Dirección del servidor al que se quiere consultar de manera IP
    ''' </summary>
    ''' <value>string con formato IP</value>
    WriteOnly Property DireccionIP As String
    ''' <summary>
    ''' Dirección 2 del servidor al que se quiere consultar de manera IP
    ''' </summary>
    ''' <value>string con formato IP</value>
    WriteOnly Property DireccionIP2 As String
    ''' <summary>
    ''' Puerto en el cual el servidor escucha las peticiones
    ''' </summary>
    ''' <value>int que represente el puerto</value>
    WriteOnly Property Puerto As Integer
    ''' <summary>
    ''' Puerto 2 en el cual el servidor escucha las peticiones
    ''' </summary>
    ''' <value>int que represente el puerto</value>
    WriteOnly Property Puerto2 As Integer
    ''' <summary>
    ''' Establece el certificado que se desea utilizar para encriptar la comunicación con el servidor
    ''' </summary>
    ''' <param name="HexCertificado">String con la información del certificado en formato hexadecimal sin espacios</param>
    Sub SetCertificadoFromHex(ByVal HexCertificado As String)
    ''' <summary>
    ''' Establece el certificado que se desea utilizar desde un archivo de certificado .PFX sin ninguna contraseña
    ''' </summary>
    ''' <param name="Path">String que indica el path dónde se encuentra el archivo .PFX</param>
    Sub SetCertificadoFromFilePFX(ByVal Path As String)
    ''' <summary>
    ''' Define el mensaje de inicio al conectarse con el servidor/proceso más alto
    ''' </summary>
    ''' <param name="MsgInicio">String con el mensaje de inicio a enviarse</param>
    Sub SetMsgInicio(ByVal MsgInicio As String)
    ''' <summary>
    ''' Inicia la conexión con el servidor/proceso más alto
    ''' </summary>
    Sub Conectar()
    ''' <summary>
    ''' detiene la conexión con el servidor
    ''' </summary>
    Sub Desconectar()
    ''' <summary>
    ''' Indica si el cliente se encuentra conectado o no
    ''' </summary>
    ''' <value>Devuelve un WelmeVo.Common.TCP.Client.ITransActTCPClient.EstadoClienteConectado</value>
    ReadOnly Property EstadoConexion() As EstadoClienteConectado
    ''' <summary>
    ''' posibles estados del cliente
    ''' </summary>
    Enum EstadoClienteConectado
        ''' <summary>
        ''' These members have no explicit values, so they are numbered 0 to 3 by position.
        ''' IniciandoConexion is the default of an unassigned variable of this type, and
        ''' reordering or inserting members changes the numbers.
        ''' </summary>
        IniciandoConexion
        ConexionEstablecida
        ConexionDetenidaPorUsuario
        ConexionCerrada
    End Enum
    ''' <summary>
    ''' Posibles estados de encriptación
    ''' </summary>
    Enum TipoEncriptacion
        ''' <summary>
        ''' The values are explicit so that integer conversions keep their meaning. Renumbering
        ''' changes what any stored or passed integer refers to.
        ''' </summary>
        TextoPlano = 0
        SSLv2 = 1
        SSLv3 = 2
        TLSv1 = 3
        TLSv11 = 4
        TLSv12 = 5
    End Enum
    ''' <summary>
    ''' Handlers of this event receive the port as a String, while the ConexionPuerto property
    ''' is an Integer.
    ''' </summary>
    Event evtCambioEstadoConexion_v001(ByVal ConexionIP As String, ByVal ConexionPuerto As String, ByVal Estado As EstadoClienteConectado, ByVal Mensaje As String)
    ''' <summary>
    ''' Evento generado al cambiar el estado
    ''' </summary>
    ''' <param name="Estado">WelmeVo.Common.TCP.Client.ITransActTCPClient.EstadoClienteConectado indica el nuevo estado</param>
    Event evtCambioEstadoConexion(ByVal Estado As EstadoClienteConectado)
    Event evtOcurrioError(ByVal MensajeDeError As String)
    Event evtLlegoMensajeDeServidor(ByVal Mensaje As String)

    ''' <summary>
    ''' Tipos de meta data a utilizar en cada mensaje
    ''' </summary>
    Enum TipoMetaDataMensajes
        ''' <summary>
        ''' SinMetaData is first, so it is the value 0 and the default for this type.
        ''' </summary>
        SinMetaData
        SeparadorInicio_SeparadorFin
        SeparadorInicio_Largo
    End Enum
    ''' <summary>
    ''' Define la meta data de los mensajes con un separador de inicio y uno de fin
    ''' </summary>
    ''' <param name="SeparadorInicioMensaje"></param>
    ''' <param name="SeparadorFinMensaje"></param>
    Sub SetMetaDataSeparadorInicioYFin(ByVal SeparadorInicioMensaje As String, ByVal SeparadorFinMensaje As String)
    ''' <summary>
    ''' Define la meta data de los mensajes con un separador de inicio y la cantidad de caracteres del largo
    ''' </summary>
    ''' <param name="SeparadorInicioMensaje"></param>
    ''' <param name="CantCaracteresLargo"></param>
    Sub SetMetaDataSeparadorInicioYLargo(ByVal SeparadorInicioMensaje As String, ByVal CantCaracteresLargo As Integer)

    Function EnviarMensajeAlServidor(ByVal Mensaje As String) As Boolean

    ''' <summary>
    ''' The DireccionIP and Puerto setters have no getters, so these two properties are how
    ''' callers read an endpoint.
    ''' </summary>
    ReadOnly Property ConexionDireccionIP As String
    ReadOnly Property ConexionPuerto As Integer
End Interface
