Imports WelmeVo.BridgeUSB.NET.BridgeUSB
Imports WelmeVo.BridgeUSB.NET.Interface.IBridgeUSB
Imports WelmeVo.BridgeUSB.NET.Interface.IImpresion
Imports WelmeVo.Common.TCP.Server

''' <summary>
''' Single instance through which the Java API reaches the bridge on a TCP port. Each message is
''' framed between STX and ETX. A terminal request is a DTOProxyMensaje in XML and is answered with
''' the same DTO carrying the reply (or the exception's message with EsException set); a print
''' request is the terminals' PRNRQC message and is answered with PRNRSP. Every answer goes back
''' on the connection the request came from.
''' </summary>
Public Class TCPBridgeWrapper

    Private Const SEPARADOR_INICIO As String = Chr(2)
    Private Const SEPARADOR_FIN As String = Chr(3)
    Private Const INICIO_MENSAJE_POS As String = "<INICMD>"

    Private Shared _Instancia As TCPBridgeWrapper
    Private Shared ReadOnly _LockInstancia As New Object

    Private WithEvents _Servidor As TCPServer
    Private _Puerto As Integer
    Private _Bridge As IBridgeUSB
    Private _Impresion As IImpresion

    Private Sub New()
    End Sub

    Public Shared Function GetInstance() As TCPBridgeWrapper
        SyncLock _LockInstancia
            If _Instancia Is Nothing Then _Instancia = New TCPBridgeWrapper
            Return _Instancia
        End SyncLock
    End Function

    Public Sub Inicializar(ByVal Puerto As Integer, ByVal ObjBridge As IBridgeUSB, ByVal ObjImpresion As IImpresion)
        _Puerto = Puerto
        _Bridge = ObjBridge
        _Impresion = ObjImpresion
    End Sub

    Public Sub Iniciar()
        _Servidor = New TCPServer(_Puerto, ITransActTCPServer.TipoEncriptacion.TextoPlano, ITransActTCPServer.TipoMetaDataMensajes.SeparadorInicio_SeparadorFin)
        _Servidor.SetMetaDataSeparadorInicioYFin(SEPARADOR_INICIO, SEPARADOR_FIN)
        _Servidor.IniciarServidor()
    End Sub

    Public Sub Detener()
        If _Servidor Is Nothing Then Exit Sub
        For Each Cliente As ITransActTCPServer.DTOTCPServerClienteConectado In _Servidor.ListaClientesConectados()
            _Servidor.CerrarleConexionACliente(Cliente.IdConexion)
        Next
        _Servidor.DetenerServidor()
        _Servidor = Nothing
    End Sub

    Private Sub LlegoMensajeDeCliente(ByVal IdConexion As Integer, ByVal DireccionIp As String, ByVal Mensaje As String, ByVal Cantidad As Integer) Handles _Servidor.evtLlegoMensajeDeCliente
        Dim Respuesta As String
        If Mensaje.StartsWith(INICIO_MENSAJE_POS) Then
            Respuesta = ProcesarImpresion(Mensaje)
        Else
            Respuesta = ProcesarMensajeAlPOS(Mensaje)
        End If
        _Servidor.EnviarMensajeACliente(IdConexion, Respuesta)
    End Sub

    Private Function ProcesarMensajeAlPOS(ByVal Mensaje As String) As String
        Dim objDTO As New DTOProxyMensaje
        Try
            DTOProxyMensaje.DTOFromXml(Mensaje, objDTO)
            objDTO.Mensaje = _Bridge.EnviarDatosAlPOS(objDTO.EmpCod, objDTO.TermCod, objDTO.Mensaje, objDTO.Timeout)
            objDTO.EsException = False
        Catch ex As Exception
            objDTO.Mensaje = ex.Message
            objDTO.EsException = True
        End Try
        Return DTOProxyMensaje.DTOToXml(objDTO)
    End Function

    Private Function ProcesarImpresion(ByVal Mensaje As String) As String
        Dim Resultado As MensajeComResultImprimirPOS
        Try
            Dim objMsg As New MensajeComRespImprimir(Mensaje)
            _Impresion.Imprimir(objMsg.TipoImpresora, objMsg.NomImpresora, objMsg.Copias, objMsg.DisVoucher)
            Resultado = New MensajeComResultImprimirPOS(0, "")
        Catch ex As Exception
            Resultado = New MensajeComResultImprimirPOS(1, ex.Message)
        End Try
        Return Resultado.ObtenerMensajePOS()
    End Function

End Class
