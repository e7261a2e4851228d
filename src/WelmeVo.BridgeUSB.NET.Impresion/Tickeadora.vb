' Turns ticket content into raw printer command strings for several receipt printer classes that
' share the ITickeadora contract. Every implementation writes through its own ImpWin (APIImpWINNT)
' instance: Inicializar starts it with a printer name, the print and feed calls stream text and
' escape sequences, and Terminar ends it. Each class keeps a left margin in spaces that is printed
' again after every line feed, so text starts indented. TickeadoraCitizen and TickeadoraRongta
' reuse the text and feed logic of TickeadoraGenerica and add barcodes, QR codes and monochrome
' bitmap logos built as byte bands.
Imports System.Drawing
Imports System.IO

''' <summary>
''' Callers are expected to call Inicializar before any print or feed call and Terminar last, since
''' each implementation forwards those two to ImpWin.Iniciar and ImpWin.Terminar.
''' </summary>
Interface ITickeadora
    Sub Inicializar(NombreImpresora As String)
    Sub CortarPapel()
    Sub SaltarLinea(Cantidad As Integer)
    Sub ImprimirTexto(Texto As TextoTicket)
    Sub ImprimirImagen(Imagen As ImagenTicket)
    Sub ImprimirCodBarras(CodBarra As CodBarrasTicket)
    Sub Terminar()
End Interface

''' <summary>
''' Plain-text printer: sends only text, line breaks, spaces for the margin and a cut command, with
''' no font or style sequences.
''' </summary>
Class TickeadoraSoloTexto
    Implements ITickeadora

    Private Const ANCHO_MAXIMO_SOLO_TEXTO As Integer = 48
    ''' <summary>
    ''' Target width used only to pad lines that begin with a space; see
    ''' RenderizarTextoAMaximoDeLinea.
    ''' </summary>
    Private Const MAXIMO_CARACTERES_LINEA_TRANSACT As Integer = 42

    Protected Overridable ReadOnly Property ANCHO_MAXIMO_TICKET As Integer
        Get
            Return ANCHO_MAXIMO_SOLO_TEXTO
        End Get
    End Property

    Private _MargenIzquierdo As Integer = 3
    ''' <summary>
    ''' Default cut sequence, replaced when the constructor gets a non-empty command.
    ''' </summary>
    Private _ComandoCortePapel As String = vbCrLf & ChrW(27) & ChrW(105)
    Private _SaltoDeLinea As Boolean
    Friend ImpWin As New APIImpWINNT

    ''' <summary>
    ''' A margin of zero or less keeps the default of 3 spaces, and a null or empty cut command
    ''' keeps the default sequence.
    ''' </summary>
    Public Sub New(ByVal MargenIzquierdo As Integer, ByVal ComandoCortarPapel As String, ByVal SaltoDeLinea As Boolean)
        If MargenIzquierdo > 0 Then
            _MargenIzquierdo = MargenIzquierdo
        End If
        If Not String.IsNullOrEmpty(ComandoCortarPapel) Then
            _ComandoCortePapel = ComandoCortarPapel
        End If
        _SaltoDeLinea = SaltoDeLinea
    End Sub

    ''' <summary>
    ''' Feeds three lines (which also prints the margin) so the last text clears the cutter before
    ''' the cut command is sent.
    ''' </summary>
    Public Overridable Sub CortarPapel() Implements ITickeadora.CortarPapel
        SaltarLinea(3)
        ImpWin.Imprimir(_ComandoCortePapel)
    End Sub

    Public Overridable Sub ImprimirCodBarras(ByVal CodBarra As CodBarrasTicket) Implements ITickeadora.ImprimirCodBarras
    End Sub

    Public Overridable Sub ImprimirImagen(ByVal Imagen As ImagenTicket) Implements ITickeadora.ImprimirImagen
    End Sub

    Public Overridable Sub ImprimirTexto(ByVal Texto As TextoTicket) Implements ITickeadora.ImprimirTexto
        ' Modifies the caller's TextoTicket in place, so the padded text stays in the object after
        ' printing.
        RenderizarTextoAMaximoDeLinea(Texto)
        ImpWin.Imprimir(Texto.Texto)
    End Sub

    ''' <summary>
    ''' Treats a leading space as a request to center: wraps the text in one space on each side per
    ''' pass until it reaches 42 characters. Example: 38 chars becomes 40 then 42; 39 chars becomes
    ''' 41 then 43, so odd lengths overshoot by one. Text not starting with a space, or empty text,
    ''' is left unchanged.
    ''' </summary>
    Private Sub RenderizarTextoAMaximoDeLinea(ByVal Texto As TextoTicket)
        Dim sTexto As String = Texto.Texto
        Dim iCantidadCaracteres As Integer = sTexto.Count()
        If iCantidadCaracteres > 0 AndAlso sTexto.ElementAt(0) = " " Then
            While iCantidadCaracteres < MAXIMO_CARACTERES_LINEA_TRANSACT
                sTexto = " " & sTexto & " "
                iCantidadCaracteres = sTexto.Count()
            End While
        End If
        Texto.Texto = sTexto
    End Sub

    Public Overridable Sub Inicializar(ByVal NombreImpresora As String) Implements ITickeadora.Inicializar
        ImpWin.Iniciar(NombreImpresora)
    End Sub

    ''' <summary>
    ''' Sends Cantidad CR/LF pairs and then the margin spaces; a Cantidad of zero or less sends no
    ''' breaks but still prints the margin.
    ''' </summary>
    Public Overridable Sub SaltarLinea(ByVal Cantidad As Integer) Implements ITickeadora.SaltarLinea
        For i As Integer = 1 To Cantidad
            ImpWin.Imprimir(vbCrLf)
        Next
        ImprimirMargenIzquierdo()
    End Sub

    Private Sub ImprimirMargenIzquierdo()
        ImpWin.Imprimir("".PadLeft(_MargenIzquierdo, " "c))
    End Sub

    Public Overridable Sub Terminar() Implements ITickeadora.Terminar
        ImpWin.Terminar()
    End Sub

End Class

''' <summary>
''' ESC/POS-style printer with font size and reverse (black background) control, using the ESC d
''' command to feed lines.
''' </summary>
Class TickeadoraGenerica
    Implements ITickeadora

    Private Const ANCHO_MAXIMO_GENERICA As Integer = 48

    Protected Overridable ReadOnly Property ANCHO_MAXIMO_TICKET As Integer
        Get
            Return ANCHO_MAXIMO_GENERICA
        End Get
    End Property

    Private _MargenIzquierdo As Integer = 0
    Private _SaltoDeLinea As Boolean
    ''' <summary>
    ''' Friend so the derived classes can write their barcode and image bytes through the same
    ''' connection.
    ''' </summary>
    Friend ImpWin As New APIImpWINNT

    ''' <summary>
    ''' A positive MargenIzquierdo is used as is; otherwise the margin centers a column of
    ''' AnchoMaximo characters within ANCHO_MAXIMO_TICKET.
    ''' </summary>
    Public Sub New(ByVal AnchoMaximo As Integer, ByVal MargenIzquierdo As Integer, ByVal SaltoDeLinea As Boolean)
        If MargenIzquierdo <= 0 Then
            ' Example: width 40 gives (48-40)/2 = 4 spaces; width 43 gives 2.5, which CInt rounds
            ' to even, so 2. Widths above 48 give a negative value, clamped to 0 below.
            _MargenIzquierdo = CInt((ANCHO_MAXIMO_TICKET - AnchoMaximo) / 2)
            If _MargenIzquierdo < 0 Then
                _MargenIzquierdo = 0
            End If
        Else
            _MargenIzquierdo = MargenIzquierdo
        End If
        _SaltoDeLinea = SaltoDeLinea
    End Sub

    ''' <summary>
    ''' Feeds three lines, then sends CR/LF and the fixed cut sequence; unlike TickeadoraSoloTexto
    ''' the cut command is not configurable.
    ''' </summary>
    Public Overridable Sub CortarPapel() Implements ITickeadora.CortarPapel
        SaltarLinea(3)
        ImpWin.Imprimir(vbCrLf & ChrW(27) & ChrW(105))
    End Sub

    Public Overridable Sub ImprimirCodBarras(ByVal CodBarra As CodBarrasTicket) Implements ITickeadora.ImprimirCodBarras
    End Sub

    Public Overridable Sub ImprimirImagen(ByVal Imagen As ImagenTicket) Implements ITickeadora.ImprimirImagen
    End Sub

    ''' <summary>
    ''' Font and background are set before every text piece; SaltarLinea resets them, so a style
    ''' applies only until the next feed.
    ''' </summary>
    Public Overridable Sub ImprimirTexto(ByVal Texto As TextoTicket) Implements ITickeadora.ImprimirTexto
        CambiarTipoLetra(Texto.TipoLetra, Texto.FuenteLetra)
        CambiarFondoNegro(Texto.FondoNegro)
        ImpWin.Imprimir(Texto.Texto)
    End Sub

    ''' <summary>
    ''' Sends GS B with 1 or 0 to switch reverse printing on or off.
    ''' </summary>
    Private Sub CambiarFondoNegro(ByVal FondoNegro As Boolean)
        If FondoNegro Then
            ImpWin.Imprimir(ChrW(29) & "B" & Chr(1))
        Else
            ImpWin.Imprimir(ChrW(29) & "B" & Chr(0))
        End If
    End Sub

    ''' <summary>
    ''' Sends one ESC ! mode byte chosen by size (0, 1, 2) and by whether TipoFuente is 1; any other
    ''' Tipo falls back to the same byte as size 0 of that branch.
    ''' </summary>
    Private Sub CambiarTipoLetra(ByVal Tipo As Integer, ByVal TipoFuente As Integer)
        If TipoFuente = 1 Then
            Select Case Tipo
                Case 0 'CHICA
                    ImpWin.Imprimir(ChrW(27) & "!" & Chr(1))
                Case 1 'MEDIANA
                    ImpWin.Imprimir(ChrW(27) & "!" & Chr(9))
                Case 2 'GRANDE
                    ImpWin.Imprimir(ChrW(27) & "!" & Chr(8))
                Case Else
                    ImpWin.Imprimir(ChrW(27) & "!" & Chr(1))
            End Select
        Else
            Select Case Tipo
                Case 0 'CHICA
                    ImpWin.Imprimir(ChrW(27) & "!" & Chr(0))
                Case 1 'MEDIANA
                    ImpWin.Imprimir(ChrW(27) & "!" & Chr(16))
                Case 2 'GRANDE 
                    ImpWin.Imprimir(ChrW(27) & "!" & Chr(32))
                Case Else
                    ImpWin.Imprimir(ChrW(27) & "!" & Chr(0))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The margin is printed right after opening so the first line is indented like every line
    ''' after a feed.
    ''' </summary>
    Public Overridable Sub Inicializar(ByVal NombreImpresora As String) Implements ITickeadora.Inicializar
        ImpWin.Iniciar(NombreImpresora)
        ImprimirMargenIzquierdo()
    End Sub

    ''' <summary>
    ''' When _SaltoDeLinea is False one fewer line is fed, so SaltarLinea(3) sends ESC d with 2.
    ''' </summary>
    Public Overridable Sub SaltarLinea(ByVal Cantidad As Integer) Implements ITickeadora.SaltarLinea
        If _SaltoDeLinea Then
            Cantidad = Cantidad
        Else
            Cantidad = Cantidad - 1
        End If
        ImpWin.Imprimir(ChrW(27) & "d" & Chr(Cantidad))
        ' Style is reset to normal text and no reverse after each feed, then the margin is printed
        ' for the new line.
        CambiarFondoNegro(False)
        CambiarTipoLetra(0, 0)
        ImprimirMargenIzquierdo()
    End Sub

    Private Sub ImprimirMargenIzquierdo()
        ImpWin.Imprimir("".PadLeft(_MargenIzquierdo, " "c))
    End Sub

    Public Overridable Sub Terminar() Implements ITickeadora.Terminar
        ImpWin.Terminar()
    End Sub

End Class

''' <summary>
''' Variant for printers using a different command set: reverse uses ESC 4/ESC 5, size uses separate
''' ESC W and ESC h commands, and it builds its own Code128 and QR sequences.
''' </summary>
Class TickeadoraStarMicronics
    Implements ITickeadora

    ''' <summary>
    ''' Narrower reference width, so automatic centering margins are smaller than in
    ''' TickeadoraGenerica.
    ''' </summary>
    Private Const ANCHO_MAXIMO_STAR_MICRONICS As Integer = 34

    Protected Overridable ReadOnly Property ANCHO_MAXIMO_TICKET As Integer
        Get
            Return ANCHO_MAXIMO_STAR_MICRONICS
        End Get
    End Property

    Private _MargenIzquierdo As Integer = 0
    Private _SaltoDeLinea As Boolean = True
    Friend ImpWin As New APIImpWINNT

    ''' <summary>
    ''' Same margin rule as TickeadoraGenerica but against 34 columns. Example: width 32 gives 1
    ''' space; width 34 or more gives 0.
    ''' </summary>
    Public Sub New(ByVal AnchoMaximo As Integer, ByVal MargenIzquierdo As Integer, ByVal SaltoDeLinea As Boolean)
        If MargenIzquierdo <= 0 Then
            _MargenIzquierdo = CInt((ANCHO_MAXIMO_TICKET - AnchoMaximo) / 2)
            If _MargenIzquierdo < 0 Then
                _MargenIzquierdo = 0
            End If
        Else
            _MargenIzquierdo = MargenIzquierdo
        End If
        _SaltoDeLinea = SaltoDeLinea
    End Sub

    ''' <summary>
    ''' Feeds three lines through SaltarLinea, then sends ESC d with 0 as the closing sequence.
    ''' </summary>
    Public Overridable Sub CortarPapel() Implements ITickeadora.CortarPapel
        SaltarLinea(3)
        ImpWin.Imprimir(ChrW(27) & "d" & Chr(0))
    End Sub

    ''' <summary>
    ''' Only Cod128 and CodQR produce output; any other barcode type is silently skipped.
    ''' </summary>
    Public Overridable Sub ImprimirCodBarras(ByVal CodBarra As CodBarrasTicket) Implements ITickeadora.ImprimirCodBarras
        If CodBarra.TipoCodBarras = CodBarrasTicket.Tipo_CodBarras.Cod128 Then
            ImpWin.Imprimir(CrearCodBarras128(CodBarra.Texto, 2))
        ElseIf CodBarra.TipoCodBarras = CodBarrasTicket.Tipo_CodBarras.CodQR Then
            ImpWin.Imprimir(CrearQR(CodBarra.Texto, 7))
        End If
    End Sub

    Public Overridable Sub ImprimirImagen(ByVal Imagen As ImagenTicket) Implements ITickeadora.ImprimirImagen
    End Sub

    Public Overridable Sub ImprimirTexto(ByVal Texto As TextoTicket) Implements ITickeadora.ImprimirTexto
        CambiarTipoLetra(Texto.TipoLetra, Texto.FuenteLetra)
        CambiarFondoNegro(Texto.FondoNegro)
        ImpWin.Imprimir(Texto.Texto)
    End Sub

    ''' <summary>
    ''' ESC 4 turns the black background on and ESC 5 turns it off.
    ''' </summary>
    Private Sub CambiarFondoNegro(ByVal FondoNegro As Boolean)
        If FondoNegro Then
            ImpWin.Imprimir(ChrW(27) & "4")
        Else
            ImpWin.Imprimir(ChrW(27) & "5")
        End If
    End Sub

    ''' <summary>
    ''' With TipoFuente 1 every size sends ESC W 0 and ESC h 0. Otherwise size 1 sets only ESC h to
    ''' 1, size 2 sets only ESC W to 1, and any unknown size sets both to 1.
    ''' </summary>
    Private Sub CambiarTipoLetra(ByVal Tipo As Integer, ByVal TipoFuente As Integer)
        If TipoFuente = 1 Then
            Select Case Tipo
                Case 0 'CHICA
                    ImpWin.Imprimir(ChrW(27) & "W" & Chr(0))
                    ImpWin.Imprimir(ChrW(27) & "h" & Chr(0))
                Case 1 'MEDIANA
                    ImpWin.Imprimir(ChrW(27) & "W" & Chr(0))
                    ImpWin.Imprimir(ChrW(27) & "h" & Chr(0))
                Case 2 'GRANDE
                    ImpWin.Imprimir(ChrW(27) & "W" & Chr(0))
                    ImpWin.Imprimir(ChrW(27) & "h" & Chr(0))
                Case Else
                    ImpWin.Imprimir(ChrW(27) & "W" & Chr(0))
                    ImpWin.Imprimir(ChrW(27) & "h" & Chr(0))
            End Select
        Else
            Select Case Tipo
                Case 0 'CHICA
                    ImpWin.Imprimir(ChrW(27) & "W" & Chr(0))
                    ImpWin.Imprimir(ChrW(27) & "h" & Chr(0))
                Case 1 'MEDIANA
                    ImpWin.Imprimir(ChrW(27) & "W" & Chr(0))
                    ImpWin.Imprimir(ChrW(27) & "h" & Chr(1))
                Case 2 'GRANDE 
                    ImpWin.Imprimir(ChrW(27) & "W" & Chr(1))
                    ImpWin.Imprimir(ChrW(27) & "h" & Chr(0))
                Case Else
                    ImpWin.Imprimir(ChrW(27) & "W" & Chr(1))
                    ImpWin.Imprimir(ChrW(27) & "h" & Chr(1))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Sends two setup sequences after opening, then the margin so the first line is indented.
    ''' </summary>
    Public Overridable Sub Inicializar(ByVal NombreImpresora As String) Implements ITickeadora.Inicializar
        ImpWin.Iniciar(NombreImpresora)
        ImpWin.Imprimir(ChrW(27) & ChrW(48) & Chr(0))
        ImpWin.Imprimir(ChrW(27) & ChrW(29) & "t" & Chr(1) & Chr(0))
        ImprimirMargenIzquierdo()
    End Sub

    ''' <summary>
    ''' Feeds with plain CR/LF pairs instead of ESC d; with _SaltoDeLinea False one line fewer is
    ''' sent.
    ''' </summary>
    Public Overridable Sub SaltarLinea(ByVal Cantidad As Integer) Implements ITickeadora.SaltarLinea
        If _SaltoDeLinea Then
            Cantidad = Cantidad
        Else
            Cantidad = Cantidad - 1
        End If
        ' Guards against a count of zero or less, which then feeds nothing but still resets the
        ' background and prints the margin.
        If Cantidad > 0 Then
            For iLinea As Integer = 1 To Cantidad
                ImpWin.Imprimir(vbCrLf)
            Next
        End If
        ' Only the background is reset here; the last font size stays in effect for the next line.
        CambiarFondoNegro(False)
        ImprimirMargenIzquierdo()
    End Sub

    Private Sub ImprimirMargenIzquierdo()
        ImpWin.Imprimir("".PadLeft(_MargenIzquierdo, " "c))
    End Sub

    Private Function CrearCodBarras128(ByVal Texto As String, ByVal Escala As Integer) As String
        Dim sTexto As String = ""
        sTexto = sTexto & vbCrLf
        sTexto = sTexto & ChrW(27) & ChrW(29) & ChrW(97) & Chr(1)
        ' The data length goes as a single character right before the data, and the sequence ends
        ' with ChrW(30) and a NUL.
        sTexto = sTexto & ChrW(27) & "b" & "621" & Chr(Len(Texto)) & Texto & ChrW(30) & Chr(0)
        Return sTexto
    End Function

    ''' <summary>
    ''' Builds a QR sequence: center, choose model, set correction level, set cell size from Escala,
    ''' store the data, print it, then return alignment to the left.
    ''' </summary>
    Private Function CrearQR(ByVal Url As String, ByVal Escala As Integer) As String
        ' The data length is sent as one character whose code equals Url.Length, so a 20-character
        ' Url sends character 20.
        Dim sLargoDatos As String = Char.ConvertFromUtf32(Url.Length())
        Dim sNivelCorreccion As String = Chr(0)
        Dim sTamanioCelda As String = Chr(Escala)
        Dim sModelo As String = Chr(2)
        Const ESC_GS As String = ChrW(27) & ChrW(29)
        Dim CmdCentrar As String = ESC_GS & "a" & Chr(1)
        Dim CmdModelo As String = ESC_GS & "yS0" & sModelo
        'Set error correction level: Low correction level
        Dim CmdNivelCorreccion As String = ESC_GS & "yS1" & sNivelCorreccion
        Dim CmdTamanioCelda As String = ESC_GS & "yS2" & sTamanioCelda
        'Store QRCode data (35 to n)
        Dim CmdGuardarDatos As String = ESC_GS & "yD1" & Chr(0) & sLargoDatos & Chr(0)
        'Print QR Code: Print the symbol data in the Symbol storage area
        Dim CmdImprimir As String = ESC_GS & "yP"

        ' Url is followed by LF before the print command, and the final ESC GS a 0 restores left
        ' alignment for later text.
        CrearQR = CmdCentrar & CmdModelo & CmdNivelCorreccion & CmdTamanioCelda & CmdGuardarDatos & Url & vbLf & CmdImprimir & vbCrLf & ESC_GS & "a" & Chr(0)
    End Function

    Public Overridable Sub Terminar() Implements ITickeadora.Terminar
        ImpWin.Terminar()
    End Sub

End Class

''' <summary>
''' Extends TickeadoraGenerica with GS k Code128, GS ( k QR codes and raster logos for this printer
''' family.
''' </summary>
Class TickeadoraCitizen
    Inherits TickeadoraGenerica

    Public Sub New(ByVal AnchoMaximo As Integer, ByVal MargenIzquierdo As Integer, ByVal SaltoDeLineaImpresora As Boolean)
        MyBase.New(AnchoMaximo, MargenIzquierdo, SaltoDeLineaImpresora)
    End Sub

    ''' <summary>
    ''' Only Cod128 and CodQR produce output; any other type prints nothing.
    ''' </summary>
    Public Overrides Sub ImprimirCodBarras(ByVal CodBarra As CodBarrasTicket)
        If CodBarra.TipoCodBarras = CodBarrasTicket.Tipo_CodBarras.Cod128 Then
            ImpWin.Imprimir(CrearCodBarras128(CodBarra.Texto, 2))
        ElseIf CodBarra.TipoCodBarras = CodBarrasTicket.Tipo_CodBarras.CodQR Then
            ImpWin.Imprimir(CrearQR(CodBarra.Texto, 7))
        End If
    End Sub

    ''' <summary>
    ''' A null bitmap prints nothing; otherwise the converted byte array is written directly.
    ''' </summary>
    Public Overrides Sub ImprimirImagen(ByVal Imagen As ImagenTicket)
        If Not IsNothing(Imagen.Imagen) Then
            ImpWin.Imprimir(ConvertirImagenEscalaGrises(Imagen.Imagen))
        End If
    End Sub

    Private Function CrearCodBarras128(ByVal Texto As String, ByVal Escala As Integer) As String
        Dim sTexto As String = ""
        sTexto = sTexto & vbCrLf
        sTexto = sTexto & ChrW(27) & ChrW(97) & Chr(1)
        ' The length byte counts the "{A" prefix plus the data. Example: "12345" sends 7. Bar
        ' height is set to 60 and module width to Escala.
        sTexto = sTexto & ChrW(29) & "h" & Chr(60) & ChrW(29) & "w" & Chr(Escala) & ChrW(29) & "k" & "I" & Chr(Len(Texto) + 2) & "{A" & Texto & Chr(0)
        ' Appends the barcode text again as ordinary characters after the symbol.
        sTexto = sTexto & Texto

        CrearCodBarras128 = sTexto & ChrW(27) & ChrW(97) & Chr(0)
    End Function

    ''' <summary>
    ''' QR sequence built from three GS ( k blocks: cell size from Escala, store data, print stored
    ''' symbol, wrapped in center and left alignment.
    ''' </summary>
    Private Function CrearQR(ByVal Url As String, ByVal Escala As Integer) As String
        Dim sTexto As String = ""

        sTexto = sTexto & vbCrLf
        sTexto = sTexto & ChrW(27) & ChrW(97) & Chr(1)
        sTexto = sTexto & ChrW(29) & "(k" & Chr(3) & Chr(0) & "1C" & Chr(Escala)
        ' pL is Url.Length + 3 to count the "1P0" bytes, and pH is fixed at 0, so the length must
        ' fit in one byte (Url up to 252 characters). Example: a 20-character Url gives pL 23.
        sTexto = sTexto & ChrW(29) & "(k" & Chr(Url.Length() + 3) & Chr(0) & "1P0" & Url
        sTexto = sTexto & ChrW(29) & "(k" & Chr(3) & Chr(0) & "1Q" & "0"

        CrearQR = sTexto & ChrW(27) & ChrW(97) & Chr(0)
    End Function

    ''' <summary>
    ''' Builds the whole logo job in memory: printer reset (ESC @), centering, the bitmap bands,
    ''' then left alignment again.
    ''' </summary>
    Private Shared Function ConvertirImagenEscalaGrises(ByVal bmpImagen As System.Drawing.Bitmap) As Byte()
        Dim binaryData As Byte()

        Using stream As New MemoryStream()
            Using bw As New BinaryWriter(stream)
                ' BinaryWriter writes each Char in UTF-8; all characters here are below 0x80, so
                ' each one becomes exactly one byte.
                bw.Write(ChrW(&H1B)) ' Esc
                bw.Write(ChrW(&H40)) ' @ 
                bw.Write(ChrW(&H1B)) ' Esc
                bw.Write(ChrW(&H61)) 'a
                bw.Write(ChrW(&H1))

                RenderLogo(bw, bmpImagen)

                'Finalizador de la imagen: se setea la alineacion nuevamente para que el texto se imprima correctamente. 
                bw.Write(ChrW(&H1B)) ' Esc
                bw.Write(ChrW(&H61)) 'a
                bw.Write(ChrW(&H0))

                ' ToArray still works after the writer has closed the MemoryStream, so the bytes
                ' are captured before the Using blocks dispose it.
                bw.Flush()
                bw.Close()

                binaryData = stream.ToArray()
            End Using
        End Using

        Return binaryData
    End Function

    ''' <summary>
    ''' Prints the bitmap as stacked 24-dot bands with ESC *, each band one column of 3 bytes per
    ''' image column, with line spacing set to 24 dots so the bands touch.
    ''' </summary>
    Private Shared Sub RenderLogo(ByVal bw As BinaryWriter, ByVal bmpImagen As System.Drawing.Bitmap)
        ' Short name for convenience
        Dim logoData As BitmapData = GetBitmapData(bmpImagen)
        Dim dots As BitArray = logoData.Dots
        ' On little-endian machines the first two bytes are the low and high byte of the width,
        ' sent as nL and nH. Example: width 300 gives 44 and 1.
        Dim widthBits As Byte() = BitConverter.GetBytes(logoData.Width)

        'ImageSettingLogotype = 24 dots high (1 byte = 8 dots)
        'LogoPitchHorizontal = 1 mm (1 mm = 8 pixel)

        ' Set pitch of vertical and horizontal dots  &  switch vertical dots from 24 to 8
        '*ESC 3 n

        bw.Write(ChrW(&H1B)) ' esc
        bw.Write(ChrW(&H33)) ' 3
        bw.Write(CByte(24))

        Dim offset As Integer = 0
        ' One band per 24 rows. Example: a 50-row image gives bands at offsets 0, 24 and 48.
        While offset < logoData.Height
            ' Defines the size of the band
            bw.Write(ChrW(&H1B)) ' esc
            bw.Write(ChrW(&H2A)) ' *
            '-median mode (Mode : 33)
            bw.Write(CByte(33))
            '-density in the horizontal direction (Wide : nL)
            bw.Write(widthBits(0))
            '-hight of band (Hight : nH)
            bw.Write(widthBits(1))

            For x As Integer = 0 To logoData.Width - 1
                For k As Integer = 0 To 2
                    Dim slice As Byte = 0
                    For b As Integer = 0 To 7
                        ' Reads 1 byte / 8 dots. One column of data in each band.    
                        Dim y As Integer = CInt((offset / 8 + k) * 8 + b)
                        Dim i As Integer = (y * logoData.Width) + x
                        Dim v As Boolean = False
                        ' Rows below the image bottom index past the dot array and print as white,
                        ' which pads the last band.
                        If i < dots.Length Then
                            v = dots(i)
                        End If
                        ' The topmost dot of each byte goes into the most significant bit.
                        slice = slice Or CByte((If(v, 1, 0)) << (7 - b))
                    Next
                    bw.Write(slice)
                Next
            Next
            offset += 8 * 3
            ' Line Feed is neccessary
            bw.Write(ControlChars.Lf)
        End While
        ' Reset vertical dots back to 60
        bw.Write(ChrW(&H1B)) ' Esc
        bw.Write(ChrW(&H33)) ' 3
        bw.Write(CByte(60))
    End Sub

    ''' <summary>
    ''' Converts the bitmap to one bit per pixel, row by row, so the dot at (x, y) sits at index y *
    ''' Width + x.
    ''' </summary>
    Private Shared Function GetBitmapData(ByVal bmpImagen As System.Drawing.Bitmap) As BitmapData
        Const threshold As Integer = 127
        Dim index As Integer = 0
        Dim dimensions As Long = bmpImagen.Width * bmpImagen.Height
        Dim dots As New BitArray(CInt(dimensions))

        Dim y As Integer = 0
        While y < bmpImagen.Height
            Dim x As Integer = 0
            While x < bmpImagen.Width
                Dim colorPixel As Color = bmpImagen.GetPixel(x, y)
                ' Weighted luminance. Example: (100, 100, 100) gives 100, below the threshold, so
                ' the dot prints; (128, 128, 128) gives 128 and stays white.
                Dim luminance As Integer = CInt(colorPixel.R * 0.3 + colorPixel.G * 0.59 + colorPixel.B * 0.11)
                dots(index) = (luminance < threshold)
                index += 1
                x += 1
            End While
            y += 1
        End While

        Return New BitmapData() With { _
            .Dots = dots, .Height = bmpImagen.Height, .Width = bmpImagen.Width _
        }
    End Function

    ''' <summary>
    ''' Holder for the thresholded dots and the bitmap size, passed from GetBitmapData to
    ''' RenderLogo.
    ''' </summary>
    Private Class BitmapData
        Public Property Dots() As BitArray
            Get
                Return m_Dots
            End Get
            Set(value As BitArray)
                m_Dots = value
            End Set
        End Property
        Private m_Dots As BitArray
        Public Property Height() As Integer
            Get
                Return m_Height
            End Get
            Set(value As Integer)
                m_Height = value
            End Set
        End Property
        Private m_Height As Integer
        Public Property Width() As Integer
            Get
                Return m_Width
            End Get
            Set(value As Integer)
                m_Width = value
            End Set
        End Property
        Private m_Width As Integer
    End Class

End Class

''' <summary>
''' Same structure as TickeadoraCitizen for another printer family: Code128 adds a GS H setting and
''' omits the trailing NUL and text, and the logo ends with a different line spacing.
''' </summary>
Class TickeadoraRongta
    Inherits TickeadoraGenerica

    Public Sub New(ByVal AnchoMaximo As Integer, ByVal MargenIzquierdo As Integer, ByVal SaltoDeLinea As Boolean)
        MyBase.New(AnchoMaximo, MargenIzquierdo, SaltoDeLinea)
    End Sub

    ''' <summary>
    ''' Only Cod128 and CodQR produce output; any other type prints nothing.
    ''' </summary>
    Public Overrides Sub ImprimirCodBarras(ByVal CodBarra As CodBarrasTicket)
        If CodBarra.TipoCodBarras = CodBarrasTicket.Tipo_CodBarras.Cod128 Then
            ImpWin.Imprimir(CrearCodBarras128(CodBarra.Texto, 2))
        ElseIf CodBarra.TipoCodBarras = CodBarrasTicket.Tipo_CodBarras.CodQR Then
            ImpWin.Imprimir(CrearQR(CodBarra.Texto, 7))
        End If
    End Sub

    ''' <summary>
    ''' A null bitmap prints nothing; otherwise the logo bytes are written directly.
    ''' </summary>
    Public Overrides Sub ImprimirImagen(ByVal Imagen As ImagenTicket)
        If Not IsNothing(Imagen.Imagen) Then
            ImpWin.Imprimir(ConvertirImagenEscalaGrises(Imagen.Imagen))
        End If
    End Sub

    Private Function CrearCodBarras128(ByVal Texto As String, ByVal Escala As Integer) As String
        Dim sTexto As String = ""
        sTexto = sTexto & vbCrLf
        sTexto = sTexto & ChrW(27) & ChrW(97) & Chr(1)
        ' Sends GS H with 2 before the barcode settings; length byte, "{A" prefix and height 60
        ' match TickeadoraCitizen.
        sTexto = sTexto & ChrW(29) & "H" & Chr(2)
        'ALTO BARRA
        sTexto = sTexto & ChrW(29) & "h" & Chr(60) & ChrW(29) & "w" & Chr(Escala) & ChrW(29) & "k" & "I" & Chr(Len(Texto) + 2) & "{A" & Texto
        'COMANDO FINAL QUE DEJA A LA IMPRESORA EN EL ESTADO ORIGINAL
        CrearCodBarras128 = sTexto & ChrW(27) & ChrW(97) & Chr(0)
    End Function

    ''' <summary>
    ''' Same GS ( k QR sequence as TickeadoraCitizen, with the same one-byte length limit.
    ''' </summary>
    Private Function CrearQR(ByVal Url As String, ByVal Escala As Integer) As String
        Dim sTexto As String = ""

        sTexto = sTexto & vbCrLf
        sTexto = sTexto & ChrW(27) & ChrW(97) & Chr(1)
        sTexto = sTexto & ChrW(29) & "(k" & Chr(3) & Chr(0) & "1C" & Chr(Escala)
        sTexto = sTexto & ChrW(29) & "(k" & Chr(Url.Length() + 3) & Chr(0) & "1P0" & Url
        sTexto = sTexto & ChrW(29) & "(k" & Chr(3) & Chr(0) & "1Q" & "0"

        CrearQR = sTexto & ChrW(27) & ChrW(97) & Chr(0)
    End Function

    ''' <summary>
    ''' Same reset, center, logo and left-align framing as in TickeadoraCitizen.
    ''' </summary>
    Private Shared Function ConvertirImagenEscalaGrises(ByVal bmpImagen As System.Drawing.Bitmap) As Byte()
        Dim binaryData As Byte()

        Using stream As New MemoryStream()
            Using bw As New BinaryWriter(stream)
                bw.Write(ChrW(&H1B)) ' Esc
                bw.Write(ChrW(&H40)) ' @ 
                bw.Write(ChrW(&H1B)) ' Esc
                bw.Write(ChrW(&H61)) 'a
                bw.Write(ChrW(&H1))

                RenderLogo(bw, bmpImagen)

                'Finalizador de la imagen: se setea la alineacion nuevamente para que el texto se imprima correctamente. 
                bw.Write(ChrW(&H1B)) ' Esc
                bw.Write(ChrW(&H61)) 'a
                bw.Write(ChrW(&H0))

                bw.Flush()
                bw.Close()

                binaryData = stream.ToArray()
            End Using
        End Using

        Return binaryData
    End Function

    ''' <summary>
    ''' Same 24-dot band encoding as TickeadoraCitizen; only the line spacing restored at the end
    ''' differs.
    ''' </summary>
    Private Shared Sub RenderLogo(ByVal bw As BinaryWriter, ByVal bmpImagen As System.Drawing.Bitmap)
        ' Short name for convenience
        Dim logoData As BitmapData = GetBitmapData(bmpImagen)
        Dim dots As BitArray = logoData.Dots
        Dim widthBits As Byte() = BitConverter.GetBytes(logoData.Width)

        'ImageSettingLogotype = 24 dots high (1 byte = 8 dots)
        'LogoPitchHorizontal = 1 mm (1 mm = 8 pixel)

        ' Set pitch of vertical and horizontal dots  &  switch vertical dots from 24 to 8
        '*ESC 3 n

        bw.Write(ChrW(&H1B)) ' esc
        bw.Write(ChrW(&H33)) ' 3
        bw.Write(CByte(24))

        Dim offset As Integer = 0
        While offset < logoData.Height
            ' Defines the size of the band
            bw.Write(ChrW(&H1B)) ' esc
            bw.Write(ChrW(&H2A)) ' *
            '-median mode (Mode : 33)
            bw.Write(CByte(33))
            '-density in the horizontal direction (Wide : nL)
            bw.Write(widthBits(0))
            '-hight of band (Hight : nH)
            bw.Write(widthBits(1))

            For x As Integer = 0 To logoData.Width - 1
                For k As Integer = 0 To 2
                    Dim slice As Byte = 0
                    For b As Integer = 0 To 7
                        ' Reads 1 byte / 8 dots. One column of data in each band.    
                        Dim y As Integer = CInt((offset / 8 + k) * 8 + b)
                        Dim i As Integer = (y * logoData.Width) + x
                        Dim v As Boolean = False
                        If i < dots.Length Then
                            v = dots(i)
                        End If
                        slice = slice Or CByte((If(v, 1, 0)) << (7 - b))
                    Next
                    bw.Write(slice)
                Next
            Next
            offset += 8 * 3
            ' Line Feed is neccessary
            bw.Write(ControlChars.Lf)
        End While
        bw.Write(ChrW(&H1B)) ' Esc
        bw.Write(ChrW(&H33)) ' 3
        ' Line spacing is restored after the logo. The value differs per maker (32 here, 60
        ' for Citizen).
        bw.Write(CByte(32))
    End Sub

    ''' <summary>
    ''' Same thresholding as TickeadoraCitizen: row-major dots, dark when luminance is below 127.
    ''' </summary>
    Private Shared Function GetBitmapData(ByVal bmpImagen As System.Drawing.Bitmap) As BitmapData
        Const threshold As Integer = 127
        Dim index As Integer = 0
        Dim dimensions As Long = bmpImagen.Width * bmpImagen.Height
        Dim dots As New BitArray(CInt(dimensions))

        Dim y As Integer = 0
        While y < bmpImagen.Height
            Dim x As Integer = 0
            While x < bmpImagen.Width
                Dim colorPixel As Color = bmpImagen.GetPixel(x, y)
                Dim luminance As Integer = CInt(colorPixel.R * 0.3 + colorPixel.G * 0.59 + colorPixel.B * 0.11)
                dots(index) = (luminance < threshold)
                index += 1
                x += 1
            End While
            y += 1
        End While

        Return New BitmapData() With { _
            .Dots = dots, .Height = bmpImagen.Height, .Width = bmpImagen.Width _
        }
    End Function

    ''' <summary>
    ''' Private copy of the dots and size holder used by this class's logo code.
    ''' </summary>
    Private Class BitmapData
        Public Property Dots() As BitArray
            Get
                Return m_Dots
            End Get
            Set(value As BitArray)
                m_Dots = value
            End Set
        End Property
        Private m_Dots As BitArray
        Public Property Height() As Integer
            Get
                Return m_Height
            End Get
            Set(value As Integer)
                m_Height = value
            End Set
        End Property
        Private m_Height As Integer
        Public Property Width() As Integer
            Get
                Return m_Width
            End Get
            Set(value As Integer)
                m_Width = value
            End Set
        End Property
        Private m_Width As Integer
    End Class

End Class
