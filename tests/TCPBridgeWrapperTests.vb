Imports System.Net
Imports System.Net.Sockets
Imports WelmeVo.BridgeUSB.NET.BridgeUSB
Imports WelmeVo.BridgeUSB.NET.Impresion
Imports WelmeVo.BridgeUSB.NET.Interface.IBridgeUSB
Imports WelmeVo.BridgeUSB.NET.TCPWrapper
Imports Xunit

Public Class TCPBridgeWrapperTests

    ''' <summary>
    ''' The message is framed with the bytes 2 and 3; the reply is read up to byte 3 or end of
    ''' stream, dropping any byte 2.
    ''' </summary>
    Private Shared Function Pedir(Puerto As Integer, Mensaje As String) As String
        Using c As New TcpClient("127.0.0.1", Puerto)
            c.ReceiveTimeout = 20000
            Dim s = c.GetStream()
            ' Encoding.Default turns the text into bytes, and each received byte becomes one
            ' character through Chr.
            Dim b = Text.Encoding.Default.GetBytes(Chr(2) & Mensaje & Chr(3))
            s.Write(b, 0, b.Length)
            Dim r As New Text.StringBuilder
            Do
                Dim n = s.ReadByte()
                If n < 0 OrElse n = 3 Then Exit Do
                If n <> 2 Then r.Append(Chr(n))
            Loop
            Return r.ToString()
        End Using
    End Function

    ''' <summary>
    ''' The request travels as DTOProxyMensaje XML with Timeout 5, and the XML reply is parsed into
    ''' resp.
    ''' </summary>
    Private Shared Function PedirAlPOS(Puerto As Integer, Emp As String, Trm As String, Mensaje As String) As DTOProxyMensaje
        Dim dto As New DTOProxyMensaje With {.EmpCod = Emp, .TermCod = Trm, .Mensaje = Mensaje, .Timeout = 5}
        Dim resp As New DTOProxyMensaje
        DTOProxyMensaje.DTOFromXml(Pedir(Puerto, DTOProxyMensaje.DTOToXml(dto)), resp)
        Return resp
    End Function

    <Fact>
    Public Sub AtiendeTerminalEImpresionYSeDetiene()
        Dim Puerto = PuertoLibre()
        Dim Bridge As New BridgeUSBImp
        ' The version query below expects the argument "010203" back as 01.02.03.
        Bridge.SetearConfiguracion(0, 5, 5, New List(Of Short), New List(Of String), "", 1, 1, 0, "", True, False,
                                   "010203", False, False, False)
        Dim Wrapper = TCPBridgeWrapper.GetInstance()
        ' Port, bridge and printing implementation are set before Iniciar starts listening.
        Wrapper.Inicializar(Puerto, Bridge, New ImpresionImp)
        Wrapper.Iniciar()
        Try
            Dim Version = PedirAlPOS(Puerto, "", "", "<INICMD>BVERQC<FINCMD><LRC>00006")
            Assert.False(Version.EsException)
            Assert.Contains("<VALOR>01.02.03<FS>", Version.Mensaje)

            ' Enterprise and terminal "999" reach no configured terminal, so the reply comes back
            ' flagged as an exception with a message.
            Dim Desconocido = PedirAlPOS(Puerto, "999", "999", "<INICMD>PINRQC<FINCMD><LRC>00006")
            Assert.True(Desconocido.EsException)
            Assert.NotEmpty(Desconocido.Mensaje)

            ' The print request is sent raw, without the DTO wrapper, and the reply is checked as
            ' raw text.
            Dim Impresion = Pedir(Puerto, "<INICMD>PRNRQC<CAMPO>COPIAS<VALOR>1<FS><FINCMD><LRC>00099")
            Assert.StartsWith("<INICMD>PRNRSP<CAMPO>CODRESP<VALOR>1<FS><CAMPO>MSGRESP<VALOR>", Impresion)
            ' The reply up to FINCMD must differ from one whose MSGRESP is empty, so MSGRESP
            ' carries some text.
            Assert.NotEqual("<INICMD>PRNRSP<CAMPO>CODRESP<VALOR>1<FS><CAMPO>MSGRESP<VALOR><FS>",
                            Impresion.Substring(0, Impresion.IndexOf("<FINCMD>")))
        Finally
            ' Stopping in Finally frees the port even when an assertion fails.
            Wrapper.Detener()
        End Try
        ' Once stopped, connecting to the port throws SocketException because nothing listens on
        ' it.
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", Puerto).Close())
    End Sub

End Class
