Imports WelmeVo.BridgeUSB.NET.BridgeUSB
Imports Xunit

' Part 002: the framed messages exchanged with a terminal and HelperMensajeria's field rules.
Public Class BridgeUSBMensajesTests

    ''' <summary>
    ''' The trailer carries the body length as five digits. For example, "PINRQC" gives
    ''' "&lt;INICMD&gt;PINRQC&lt;FINCMD&gt;&lt;LRC&gt;00006".
    ''' </summary>
    Friend Shared Function Armar(ByVal Cuerpo As String) As String
        Return "<INICMD>" & Cuerpo & "<FINCMD><LRC>" & Cuerpo.Length.ToString("00000")
    End Function

    Private Shared Function Campo(ByVal Nombre As String, ByVal Valor As String) As String
        Return "<CAMPO>" & Nombre & "<VALOR>" & Valor & "<FS>"
    End Function

    ''' <summary>
    ''' Builds a valid frame and passes it through the factory, which picks the message class from
    ''' the leading command.
    ''' </summary>
    Private Shared Function Construir(ByVal Cuerpo As String) As absMensajeComRecibidoDesdePOS
        Return absMensajeComRecibidoDesdePOS.ConstruirMensajeRecibido(Armar(Cuerpo))
    End Function

    <Fact>
    Public Sub RecibidosSeInterpretanSegunComando()
        ' WAKRSP produces a MensajeComRespInicio. CargarDatosEnPOS copies its fields into the POS
        ' and turns APPVER "12" into the number 12.
        Dim Inicio = Construir("WAKRSP" & Campo("NROSERIE", "S1") & Campo("APPVER", "12") & Campo("EMPCOD", "10") & Campo("TERMCOD", "20") & Campo("MODELO", "M") & Campo("SISOP", "OS"))
        Dim objPOS As New POS(3, 0, 10, 10, "", 0, 1, 0, "", True, False, "010203")
        CType(Inicio, MensajeComRespInicio).CargarDatosEnPOS(objPOS)
        Assert.Equal({"S1", "10", "20", "M", "OS"}, {objPOS.NroSerie, objPOS.EmpCod, objPOS.TermCod, objPOS.Modelo, objPOS.SisOp})
        Assert.Equal(12, objPOS.AppVer)

        ' TIPOIMPRESORA and COPIAS are parsed as integers. DISVOUCHER keeps its "|" unchanged.
        Dim Imp = CType(Construir("PRNRQC" & Campo("TIPOIMPRESORA", "2") & Campo("NOMIMPRESORA", "P1") & Campo("COPIAS", "3") & Campo("DISVOUCHER", "T|X")), MensajeComRespImprimir)
        Assert.Equal(absMensajeComRecibidoDesdePOS.TipoMensajeRecibidoDesdePOS.RespuestaParaImprimir, Imp.TipoMensajeRecibido)
        Assert.Equal(Tuple.Create(2, "P1", 3, "T|X"), Tuple.Create(Imp.TipoImpresora, Imp.NomImpresora, Imp.Copias, Imp.DisVoucher))

        Dim Ping = CType(Construir("PINRQC" & Campo("NROSERIE", "123")), MensajeComPing)
        Assert.Equal("123", Ping.NroSerie)

        ' An unrecognised command falls through to MensajeComRespParaAPI, which hands back the
        ' whole framed text unchanged.
        Dim Otro As String = Armar("XYZRSP" & Campo("A", "1"))
        Dim Api = CType(absMensajeComRecibidoDesdePOS.ConstruirMensajeRecibido(Otro), MensajeComRespParaAPI)
        Assert.Equal(Otro, Api.ObtenerMsg())
    End Sub

    <Theory>
    <InlineData("ETHRQC", absMensajeComRecibidoDesdePOS.TipoMensajeRecibidoDesdePOS.RespuestaParaReenviarPorETH)>
    <InlineData("ESMRQC", absMensajeComRecibidoDesdePOS.TipoMensajeRecibidoDesdePOS.RespuestaParaReenviarPorETHHttp)>
    Public Sub ReenvioEthernetConMensajeAnidado(ByVal Comando As String, ByVal Tipo As absMensajeComRecibidoDesdePOS.TipoMensajeRecibidoDesdePOS)
        ' The MSG field holds a complete frame of its own. MensajeEthernet must return it intact,
        ' and the outer length counts it as well.
        Dim Anidado As String = Armar("TRXRQC" & Campo("MONTO", "100"))
        Dim Eth = CType(Construir(Comando & Campo("DIRECCION", "127.0.0.1") & Campo("PUERTO", "5000") & Campo("DIRECCION2", "localhost") & Campo("PUERTO2", "5001") &
                                  Campo("TIMEOUT", "7") & Campo("IPENUSO", "2") & Campo("MSG", Anidado)), MensajeComRespReenviarETH)
        Assert.Equal(Tipo, Eth.TipoMensajeRecibido)
        Assert.Equal(Anidado, Eth.MensajeEthernet)
        Assert.Equal(Tuple.Create("127.0.0.1", 5000, "localhost", 5001, 7, 2), Tuple.Create(Eth.DireccionDestinatario, Eth.PuertoDestinatario, Eth.DireccionDestinatario2, Eth.PuertoDestinatario2, Eth.TimeoutSegundos, Eth.IpEnUso))
    End Sub

    <Fact>
    Public Sub LargoIncorrectoSeRechaza()
        ' The body "PINRQC<CAMPO>NROSERIE<VALOR>1<FS>" is 6 + 7 + 8 + 7 + 1 + 4 = 33 characters,
        ' so 00099 does not match. The second input has no trailer at all.
        Dim Malo As String = "<INICMD>PINRQC" & Campo("NROSERIE", "1") & "<FINCMD><LRC>00099"
        Assert.ThrowsAny(Of Exception)(Function() absMensajeComRecibidoDesdePOS.ConstruirMensajeRecibido(Malo))
        Assert.ThrowsAny(Of Exception)(Function() absMensajeComRecibidoDesdePOS.ConstruirMensajeRecibido("<INICMD>PIN"))
    End Sub

    <Fact>
    Public Sub EnviadosLlevanCamposYLargo()
        Assert.Equal(Armar("WAKRQC" & Campo("BRIDGEVERSION", "010203")), New MensajeComInicioPOS("010203").ObtenerMensajePOS())
        Assert.Equal(Armar("PRNRSP" & Campo("CODRESP", "1") & Campo("MSGRESP", "SIN PAPEL")), New MensajeComResultImprimirPOS(1, "SIN PAPEL").ObtenerMensajePOS())
        ' Fields come out in the order CODRESP, MSGRESP, IPENUSO, MSG, although the constructor
        ' takes the message before IPENUSO.
        Assert.Equal(Armar("ETHRSP" & Campo("CODRESP", "0") & Campo("MSGRESP", "") & Campo("IPENUSO", "2") & Campo("MSG", "R")), New MensajeComResultReenviarETHPOS(0, "", "R", 2).ObtenerMensajePOS())
        Assert.Equal(Armar("PINRSP" & Campo("CODRESP", "0")), New MensajeComPingPos(0).ObtenerMensajePOS())
        ' A message coming from the API is passed on untouched, without any frame added.
        Assert.Equal("X", New MensajeComEnvioDesdeAPI("X").ObtenerMensajePOS())
    End Sub

    <Fact>
    Public Sub HelperMensajeriaReglasDeCampos()
        Dim h As New HelperMensajeria
        Dim Campos = h.ObtenerCamposMensaje(Armar("PINRSP" & Campo("CODRESP", "0") & Campo("NOTA", "a&b")))
        Assert.Equal("0", h.ObtenerValorCampo(Campos, "CODRESP"))
        ' The value "a&b" is read back as "ab", because field parsing drops the ampersand.
        Assert.Equal("ab", h.ObtenerValorCampo(Campos, "NOTA"))
        ' ExisteCampoEnLista trims and ignores case. ObtenerValorCampo matches exactly, and when
        ' it fails it throws with the requested name as its message.
        Assert.True(h.ExisteCampoEnLista(Campos, " codresp "))
        Assert.Equal("codresp", Assert.ThrowsAny(Of Exception)(Function() h.ObtenerValorCampo(Campos, "codresp")).Message)
        ' QuitarCaracteresEspeciales returns "x&amp;y" unchanged.
        Assert.Equal("x&amp;y", h.QuitarCaracteresEspeciales("x&amp;y"))
        ' The body "PINRSP" is 6 characters against a declared length of 1.
        Assert.Contains("FALLO LRC", Assert.ThrowsAny(Of Exception)(Function() h.ControlarCRCYRecortarMensajePOS("<INICMD>PINRSP<FINCMD><LRC>00001")).Message)
    End Sub
End Class
