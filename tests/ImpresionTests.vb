Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports WelmeVo.BridgeUSB.NET.Impresion
Imports Xunit

''' <summary>
''' Prints through ImpresionImp's own ImprimirVoucher (below ServiceController.GetServices,
''' which Mono lacks) to the spooler stand-in stubs/winspool.c, and reads the job's bytes back.
''' </summary>
Public Class ImpresionTests
    Implements IDisposable

    ''' <summary>
    ''' The voucher mixes LF and CRLF line ends, switches to font 1 and back to font 0 with the two
    ''' FUENTE tags, and ends with a barcode, a QR, a logo and a cut.
    ''' </summary>
    Private Const VOUCHER As String = "<LOGO>" & vbLf & "<C>chica<M>mediana<G>grande" & vbLf & "<N>negro</N> normal" & vbCrLf &
        "<FUENTE>" & vbLf & "<C>b chica<M>b mediana<G>b grande" & vbLf & "<FUENTE>" & vbLf & "<G>c grande" & vbLf &
        "<BARRAS>12345" & vbLf & "<QR>HTTP://X" & vbLf & "<CORTE>"

    ' ESC/POS sizes (ESC !) with GS B reverse, in font 0, font 1 and back in font 0, and the ESC i cut.
    Private Const ESCPOS As String = "{ESC}!{0}{GS}B{0}chica{ESC}!{16}{GS}B{0}mediana{ESC}! {GS}B{0}grande|{ESC}!{0}{GS}B{1}negro{ESC}!{0}{GS}B{0} normal|" &
        "{ESC}!{1}{GS}B{0}b chica{ESC}!{9}{GS}B{0}b mediana{ESC}!{8}{GS}B{0}b grande|{ESC}! {GS}B{0}c grande|{13}{10}{ESC}i|"
    ''' <summary>
    ''' Code 128 expected for "12345": height "&lt;" (60), width 2 and type "I" with length 7, which
    ''' counts the "{A" prefix plus the five digits.
    ''' </summary>
    Private Const COD128 As String = "{GS}h<{GS}w{2}{GS}kI{7}{A12345|"
    Private Const QR As String = "{GS}(k{3}{0}1C{7}{GS}(k{11}{0}1P0HTTP://X{GS}(k{3}{0}1Q0|"
    ''' <summary>
    ''' Logo expected as init, centering, line spacing 24, then a bit image whose width is sent low
    ''' byte first: {0}{1} is 256.
    ''' </summary>
    Private Const LOGO As String = "{ESC}@{ESC}a{1}{ESC}3{24}{ESC}*!{0}{1}{0}{0}{0}|"
    ''' <summary>
    ''' Type 5 sets sizes with ESC W and ESC h, prints the barcode with ESC b and the QR with ESC GS
    ''' y, and ends by feeding with ESC d {0}.
    ''' </summary>
    Private Const STAR As String = "{ESC}W{0}{ESC}h{0}{ESC}5chica{ESC}W{0}{ESC}h{1}{ESC}5mediana{ESC}W{1}{ESC}h{0}{ESC}5grande|{ESC}4negro{ESC}W{0}{ESC}h{0}{ESC}5 normal|" &
        "{ESC}W{0}{ESC}h{0}{ESC}5b grande|{ESC}W{1}{ESC}h{0}{ESC}5c grande|{ESC}b621{5}12345{30}{0}|" &
        "{ESC}{GS}yS0{2}{ESC}{GS}yS1{0}{ESC}{GS}yS2{7}{ESC}{GS}yD1{0}{8}{0}HTTP://X{10}{ESC}{GS}yP|{ESC}d{0}"

    ''' <summary>
    ''' Folder where the spooler stub writes each job as a file named after its printer.
    ''' </summary>
    Private ReadOnly _Carpeta As String

    Public Sub New()
        _Carpeta = Path.Combine(Path.GetTempPath(), "winspool-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(_Carpeta)
        ' The stub reads this process-wide variable, so each test sets it to its own folder before
        ' printing.
        Environment.SetEnvironmentVariable("WINSPOOL_DIR", _Carpeta)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deleting recursively also removes the job files written during the test.
        Directory.Delete(_Carpeta, True)
    End Sub

    Private Function Imprimir(tipo As Integer, texto As String, Optional margen As Integer = 0, Optional salto As Boolean = True, Optional corte As String = "") As String
        Dim imp As New ImpresionImp With {.MargenIzquierdo = margen, .SaltoDeLinea = salto, .ComandoDeCorte = corte}
        ' A fresh printer name per call keeps two jobs in one test in separate files.
        Dim impresora As String = "Ticket " & Guid.NewGuid.ToString("N")
        Try
            ' ImprimirVoucher is not public, so it is reached by reflection with the arguments
            ' tipo, impresora and texto.
            GetType(ImpresionImp).GetMethod("ImprimirVoucher", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(imp, New Object() {tipo, impresora, texto})
        Catch ex As TargetInvocationException
            ' Rethrowing the inner exception makes a failing print report its own error instead of
            ' the reflection wrapper.
            Throw ex.InnerException
        End Try
        ' Control bytes are shown as {ESC}, {GS} or {n}.
        Dim sb As New StringBuilder
        For Each b In File.ReadAllBytes(Path.Combine(_Carpeta, impresora))
            ' A line feed shows as {10} and the byte 16 as {16}; printable bytes from 32 to 126
            ' stay as their characters.
            sb.Append(If(b = 27, "{ESC}", If(b = 29, "{GS}", If(b < 32 OrElse b > 126, "{" & b & "}", ChrW(b).ToString))))
        Next
        Return sb.ToString
    End Function

    <Theory>
    <InlineData(0, ESCPOS, "{GS}k|{GS}(k|{ESC}*")>
    <InlineData(1, ESCPOS & COD128 & "{0}12345|" & QR & LOGO & "{ESC}3<", "")>
    <InlineData(2, ESCPOS & "{GS}H{2}" & COD128 & QR & LOGO & "{ESC}3 ", "")>
    <InlineData(3, ESCPOS & "{GS}H{2}" & COD128 & LOGO & "{ESC}3 ", "{GS}(k|{GS}y")>
    <InlineData(4, ESCPOS & COD128 & "{0}12345|" & LOGO & "{ESC}3<", "{GS}(k|{GS}y")>
    <InlineData(5, STAR, "{ESC}!|{GS}B|{GS}k|{ESC}*")>
    <InlineData(6, "chicamedianagrande|negro normal|b chicab medianab grande", "{ESC}|{GS}|12345|HTTP")>
    <InlineData(7, "chicamedianagrande|{13}{10}{ESC}i", "{ESC}!|{GS}|{ESC}*|12345|HTTP")>
    Public Sub ImprimeElVoucherConLosComandosDeCadaImpresora(tipo As Integer, presentes As String, ausentes As String)
        ' Each fragment between "|" in presentes must appear and each one in ausentes must not;
        ' empty fragments are skipped, so "" asserts nothing.
        Dim salida As String = Imprimir(tipo, VOUCHER)
        For Each s In presentes.Split("|"c).Where(Function(x) x <> "")
            Assert.Contains(s, salida)
        Next
        For Each s In ausentes.Split("|"c).Where(Function(x) x <> "")
            Assert.DoesNotContain(s, salida)
        Next
    End Sub

    ''' <summary>
    ''' The margin is the run of spaces written after the last line feed, just before the cut.
    ''' The widest line counts its text only: no modifiers and no code lines.
    ''' </summary>
    <Theory>
    <InlineData(0, 40, 0, 4)>
    <InlineData(0, 60, 0, 0)>
    <InlineData(0, 40, 5, 5)>
    <InlineData(3, 40, 0, 2)>
    <InlineData(4, 40, 0, 1)>
    <InlineData(5, 30, 0, 2)>
    <InlineData(5, 40, 0, 0)>
    <InlineData(6, 40, 0, 15)>
    <InlineData(6, 80, 0, 0)>
    <InlineData(6, 40, 7, 7)>
    <InlineData(7, 40, 0, 3)>
    <InlineData(7, 40, 5, 5)>
    Public Sub AplicaElMargenIzquierdo(tipo As Integer, ancho As Integer, margen As Integer, esperado As Integer)
        ' One large bold line of ancho X's plus a 90-character QR line; as the QR line does not
        ' count, the margin follows ancho only, e.g. type 6 gives 15 spaces at width 40 and none
        ' at 80.
        Dim texto As String = "<G><N>" & New String("X"c, ancho) & "</N>" & vbLf & "<QR>" & New String("Y"c, 90)
        ' A margen above 0 replaces the computed margin, as in type 6 with 7, which expects 7.
        Dim salida As String = Imprimir(tipo, texto, margen)
        ' Group 1 captures the spaces at the very end of the output, before an optional cut
        ' sequence; its length is the margin.
        Assert.Equal(esperado, Regex.Match(salida, "( *)(\{13\}\{10\}\{ESC\}i|\{ESC\}d\{0\})?$").Groups(1).Length)
    End Sub

    <Theory>
    <InlineData(0, "A{ESC}d{1}", "A{ESC}d{0}")>
    <InlineData(5, "A{13}{10}{ESC}5", "A{ESC}5")>
    <InlineData(6, "A {13}{10}", "A")>
    Public Sub SinSaltoDeLineaAvanzaUnaLineaMenos(tipo As Integer, conSalto As String, sinSalto As String)
        ' Margin 1 puts a space before "A"; with SaltoDeLinea the output has one more line feed,
        ' e.g. type 0 feeds with ESC d {1} instead of {0}.
        Assert.Contains(conSalto, Imprimir(tipo, "A", 1, True))
        Dim salida As String = Imprimir(tipo, "A", 1, False)
        Assert.Contains(sinSalto, salida)
        ' The longer sequence must be gone, not just the shorter one present.
        Assert.DoesNotContain(conSalto, salida)
    End Sub

    <Fact>
    Public Sub SoloTextoCentraElTextoQueEmpiezaConEspacioYUsaSuCorte()
        ' Type 7 writes plain text, and ComandoDeCorte is passed through as the literal text
        ' {CORTE}.
        Dim salida As String = Imprimir(7, " TOTAL" & vbLf & "FIN", corte:="{CORTE}")
        ' " TOTAL" is centered with 19 spaces before and 18 after, while "FIN" gets a margin of 3
        ' spaces.
        Assert.StartsWith(New String(" "c, 19) & "TOTAL" & New String(" "c, 18) & "{13}{10}   FIN{13}{10}", salida)
        Assert.EndsWith("{13}{10}   {CORTE}", salida)
        ' The given cut replaces the ESC i cut of type 7.
        Assert.DoesNotContain("{ESC}i", salida)
    End Sub

End Class
