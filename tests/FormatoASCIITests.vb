Imports WelmeVo.Common.Formatter
Imports Xunit

' FormatoASCII (005) conversions.
Public Class FormatoASCIITests

    ''' <summary>
    ''' Each test gets a fresh class instance from xUnit, so this converter is never shared between
    ''' tests.
    ''' </summary>
    Private ReadOnly F As New FormatoASCII()

    <Fact>
    Public Sub ConvierteASCIIyHEX()
        ' ASCIIToHEX writes two uppercase hex digits per character: "A" is 41, "b" 62, "c" 63 and
        ' the tab 09.
        Assert.Equal("41626309", F.ASCIIToHEX("Abc" & vbTab))
        Assert.Equal("", F.ASCIIToHEX(""))
        Assert.Equal("ABC", F.HEXToASCII("414243"))
        ' With an odd digit count, the lone last nibble "4" becomes its own character, Chr(4).
        Assert.Equal("A" & Chr(4), F.HEXToASCII("414"))
    End Sub

    ' "=" packs as the nibble D; odd input gets a "0" nibble, on the left unless bDerecha;
    ' nBytes pads with NUL bytes.
    <Fact>
    Public Sub ConvierteBCD()
        Assert.Equal("1234", F.ASCIIToHEX(F.ASCIItoBCD("1234")))
        Assert.Equal("0123", F.ASCIIToHEX(F.ASCIItoBCD("123")))
        Assert.Equal("1230", F.ASCIIToHEX(F.ASCIItoBCD("123", 0, True)))
        Assert.Equal("12D4", F.ASCIIToHEX(F.ASCIItoBCD("12=4")))
        Assert.Equal("000012", F.ASCIIToHEX(F.ASCIItoBCD("12", 3)))
        Assert.Equal("120000", F.ASCIIToHEX(F.ASCIItoBCD("12", 3, True)))
        ' BCDtoASCII writes each byte as two hex digits, so the nibble D shows as the letter "D":
        ' &HD gives "0D" and &H12 gives "12".
        Assert.Equal("0D12", F.BCDtoASCII(Chr(&HD) & Chr(&H12)))
    End Sub

    <Fact>
    Public Sub ConvierteBIN()
        Assert.Equal("10100101", F.HEXtoBIN("A5"))
        Assert.Equal("000011111110", F.HEXtoBIN("0FE"))
        Assert.Equal("A5", F.BINtoHEX("10100101"))
        ' Bits left over after the last full group of eight produce nothing: the ninth bit is
        ' dropped and "10100001" gives A1.
        Assert.Equal("A1", F.BINtoHEX("101000011"))
    End Sub

    <Fact>
    Public Sub ConvierteDEC()
        Assert.Equal(31L, F.HEXToDEC("1F"))
        Assert.Equal(65535L, F.HEXToDEC("ffFF"))
        ' An invalid digit makes HEXToDEC return 0 rather than throw.
        Assert.Equal(0L, F.HEXToDEC("1G"))
        Assert.Equal("12C", F.DECToHEX(300))
        Assert.Equal("0", F.DECToHEX(0))
        Assert.Equal("000A", F.DECToHEX(10, 4))
        ' A width shorter than the value keeps only the rightmost digits.
        Assert.Equal("34", F.DECToHEX(&H1234, 2))
    End Sub

    <Theory>
    <InlineData("0123456789")>
    <InlineData("9876543210DD")>
    <InlineData("00FF7A")>
    Public Sub IdaYVuelta(Hex As String)
        Assert.Equal(Hex, F.ASCIIToHEX(F.HEXToASCII(Hex)))
        Assert.Equal(Hex, F.BCDtoASCII(F.ASCIItoBCD(Hex)))
        Assert.Equal(Hex, F.BINtoHEX(F.HEXtoBIN(Hex)))
        ' DECToHEX writes no leading zeros, so "00FF7A" comes back as "FF7A" and only matches
        ' after trimming.
        Assert.Equal(Hex.TrimStart("0"c), F.DECToHEX(F.HEXToDEC(Hex)))
    End Sub

End Class
