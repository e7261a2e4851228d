' Prints a text voucher on a receipt or laser printer, as many copies as requested. Imprimir first
' makes sure the Windows print spooler is running, then fills in printer name, printer type and
' copy count from the stored defaults when the caller leaves them blank or at zero or below. For
' each copy, ImprimirVoucher has the Helper split the voucher into lines and asks
' ConstruirTickeadora for an ITickeadora matching the type number. It then sends each line to that
' printer as a paper cut, logo, barcode, font toggle or plain text. The printer object needs
' Inicializar before any output and Terminar last; the Bematech and Epson classes build ESC/POS
' command bytes for barcodes and raster logos.
Imports System.Drawing
Imports System.IO
Imports WelmeVo.BridgeUSB.NET.[Interface].IImpresion

''' <summary>
''' MarshalByRefObject lets callers use this object across a remoting boundary, and
''' InitializeLifetimeService below keeps that remote instance alive.
''' </summary>
<Serializable()> _
Public Class ImpresionImp
    Inherits MarshalByRefObject

    Implements IImpresion

    ''' <summary>
    ''' Created in the constructor and reused for every copy. It parses voucher lines and builds the
    ''' text, image and barcode pieces handed to the printer object.
    ''' </summary>
    Private _Helper As Helper

    Private _TipoImpresoraDefecto As Integer
    Private _CantidadCopiasDefecto As Integer

    ''' <summary>
    ''' The integer TipoImpresora passed to Imprimir is matched against these values. Any other
    ''' number makes ConstruirTickeadora return Nothing, and nothing is printed.
    ''' </summary>
    Private Enum Tipo_Impresora
        Generica = 0
        Citizen = 1
        Rongta = 2
        Bematech = 3
        Epson = 4
        StarMicronics = 5
        LaserA4 = 6
        SoloTexto = 7
    End Enum

    Public Sub New()
        _Helper = New Helper
    End Sub

    Public Property PuertoImpresion As Integer Implements IImpresion.PuertoImpresion

    Public Property ImpresoraPorDefecto As String Implements IImpresion.ImpresoraPorDefecto

    Public Property TipoImpresoraPorDefecto As Integer Implements IImpresion.TipoImpresoraPorDefecto
        Get
            Return _TipoImpresoraDefecto
        End Get
        Set(value As Integer)
            _TipoImpresoraDefecto = value
        End Set
    End Property

    Public Property CantidadCopiasPorDefecto As Integer Implements IImpresion.CantidadCopiasPorDefecto
        Get
            Return _CantidadCopiasDefecto
        End Get
        Set(value As Integer)
            _CantidadCopiasDefecto = value
        End Set
    End Property

    Public Property MargenIzquierdo As Integer Implements IImpresion.MargenIzquierdo

    Public Property ComandoDeCorte As String Implements IImpresion.ComandoDeCorte

    Public Property SaltoDeLinea As Boolean Implements IImpresion.SaltoDeLinea

    Public Event evtImprimiendo(NomImpresora As String) Implements IImpresion.evtImprimiendo

    ''' <summary>
    ''' Zero or negative TipoImpresora and Copias fall back to the stored defaults. Because Generica
    ''' is 0, an explicit 0 reaches Generica only when the default type is also 0. If
    ''' CantidadCopiasPorDefecto is 0 as well, the loop below runs no times.
    ''' </summary>
    Public Sub Imprimir(ByVal TipoImpresora As Integer, NomImpresora As String, Copias As Integer, DisVoucher As String) Implements IImpresion.Imprimir
        ' Looks up the Windows print spooler by service name. If no such service exists, the start
        ' step is skipped and printing goes ahead anyway.
        Dim servicio As ServiceProcess.ServiceController = (From s In ServiceProcess.ServiceController.GetServices() Where s.ServiceName = "Spooler").FirstOrDefault

        'Inicia el servicio al no encontrarse: en los Windows Server no está andando por defecto.
        If Not IsNothing(servicio) Then
            If servicio.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                servicio.Start()
                ' Waits at most 10 seconds for the service to reach Running. ServiceController
                ' throws a timeout exception if it does not get there in time.
                servicio.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, New TimeSpan(0, 0, 10))
            End If
        End If

        'Carga impresora por defecto
        NomImpresora = CargarImpresoraPorDefecto(NomImpresora)

        ' Raised with the resolved name before the "NO IMPRIMIR" check, so listeners are notified
        ' even when nothing will be printed.
        RaiseEvent evtImprimiendo(NomImpresora)

        'No imprimir ticket
        If NomImpresora.Equals("NO IMPRIMIR") Then
            ' The match against "NO IMPRIMIR" is exact and case-sensitive, so "no imprimir" would
            ' be sent to a printer by that name.
            Exit Sub
        End If

        'Tipo de impresora: the caller's type, or the default one when none (0) is given
        If (TipoImpresora <= 0) Then
            TipoImpresora = TipoImpresoraPorDefecto
        End If

        'Cantidad de copias
        If (Copias <= 0) Then
            Copias = CantidadCopiasPorDefecto
        End If

        'Imprimir
        For i = 1 To Copias
            ' Every copy re-parses the voucher and builds a new printer object, so no font or
            ' margin state carries over between copies.
            ImprimirVoucher(TipoImpresora, NomImpresora, DisVoucher)
        Next

    End Sub

    ''' <summary>
    ''' Only a blank or whitespace-only name is replaced (VB Trim turns Nothing into ""). The stored
    ''' ImpresoraPorDefecto wins; if that is blank too, a fresh PrinterSettings supplies the system
    ''' default printer. A non-blank name is returned untouched, padding included.
    ''' </summary>
    Private Function CargarImpresoraPorDefecto(ByVal NomImpresora As String) As String

        If Trim(NomImpresora) = "" Then

            If Trim(ImpresoraPorDefecto) = "" Then

                Dim oImpresora As New Printing.PrinterSettings

                NomImpresora = oImpresora.PrinterName

            Else

                NomImpresora = ImpresoraPorDefecto

            End If

        End If

        Return NomImpresora

    End Function

    Private Sub ImprimirVoucher(ByVal TipoImpresora As Integer, ByVal NomImpresora As String, ByVal DisVoucher As String)

        ' The line width passed to the printer object is worked out from these same lines, so
        ' margin centering depends on the voucher content.
        Dim lineas As List(Of String) = _Helper.ObtenerLineasImpresion(DisVoucher)
        Dim tickeadora As ITickeadora = ConstruirTickeadora(TipoImpresora, _Helper.CalcularAnchoLineaTicket(lineas), MargenIzquierdo, ComandoDeCorte, SaltoDeLinea)
        Dim numeroFuente As Integer

        ' Starts at 0 for every copy. Each font-change marker line flips it between 0 and 1, and
        ' the current value shapes how later text lines are built.
        numeroFuente = 0

        If IsNothing(tickeadora) Then
            ' Leaving here means Inicializar and Terminar are never called, so no print job is
            ' opened for an unknown type.
            Exit Sub
        End If

        tickeadora.Inicializar(NomImpresora)

        'Construir ticket
        For Each linea In lineas

            If _Helper.EsCortePapel(linea) Then
                tickeadora.CortarPapel()
            ElseIf _Helper.EsLogo(linea) Then
                tickeadora.ImprimirImagen(_Helper.ConstruirImagen)
            ElseIf _Helper.EsCodBarras(linea) Or _Helper.EsCodQR(linea) Then
                tickeadora.ImprimirCodBarras(_Helper.ConstruirCodBarras(linea))
            ElseIf _Helper.EsCambioFuente(linea) Then
                If numeroFuente = 0 Then
                    numeroFuente = 1
                Else
                    numeroFuente = 0
                End If
            Else
                For Each texto In _Helper.ConstruirLineaConModificadores(linea, numeroFuente)
                    tickeadora.ImprimirTexto(texto)
                Next
            End If

            ' Runs after every line, including cut, logo, barcode and font-marker lines, so each
            ' voucher line ends with one call to SaltarLinea(1).
            tickeadora.SaltarLinea(1)

        Next

        'Corte papel
        tickeadora.CortarPapel()

        'Fin
        tickeadora.Terminar()

    End Sub

    ''' <summary>
    ''' Only SoloTexto receives the cut command, and it gets no width. All other types get the
    ''' computed width, the margin and the line-break flag.
    ''' </summary>
    Private Function ConstruirTickeadora(ByVal TipoImpresora As Integer, ByVal AnchoMaximo As Integer, ByVal MargenIzquierdo As Integer, ByVal ComandoDeCorte As String, ByVal SaltoDeLinea As Boolean) As ITickeadora

        With Me

            Select Case TipoImpresora
                Case Tipo_Impresora.Generica
                    Return New TickeadoraGenerica(AnchoMaximo, MargenIzquierdo, SaltoDeLinea)
                Case Tipo_Impresora.Citizen
                    Return New TickeadoraCitizen(AnchoMaximo, MargenIzquierdo, SaltoDeLinea)
                Case Tipo_Impresora.Rongta
                    Return New TickeadoraRongta(AnchoMaximo, MargenIzquierdo, SaltoDeLinea)
                Case Tipo_Impresora.Bematech
                    Return New TickeadoraBematech(AnchoMaximo, MargenIzquierdo, SaltoDeLinea)
                Case Tipo_Impresora.Epson
                    Return New TickeadoraEpson(AnchoMaximo, MargenIzquierdo, SaltoDeLinea)
                Case Tipo_Impresora.StarMicronics
                    Return New TickeadoraStarMicronics(AnchoMaximo, MargenIzquierdo, SaltoDeLinea)
                Case Tipo_Impresora.LaserA4
                    Return New LaserA4(AnchoMaximo, MargenIzquierdo, SaltoDeLinea)
                Case Tipo_Impresora.SoloTexto
                    Return New TickeadoraSoloTexto(MargenIzquierdo, ComandoDeCorte, SaltoDeLinea)
                Case Else
                    Return Nothing
            End Select

        End With

    End Function

    ''' <summary>
    ''' Returning Nothing gives the remoted instance an infinite lease, so it is not collected while
    ''' clients still hold a reference.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object

        Return Nothing

    End Function

End Class

''' <summary>
''' Writes only text and line breaks through APIImpWINNT. The cut, barcode and image calls do
''' nothing here. The margin is made of leading spaces, and the page width is counted in characters.
''' </summary>
Friend Class LaserA4 'Esta impresora sale a 0,0 no tiene margen

    Implements ITickeadora

    Private Const ANCHO_MAXIMO_LASER_A4 As Integer = 70

    Private _MargenIzquierdo As Integer = 0
    Private _SaltoDeLinea As Boolean = True
    ''' <summary>
    ''' Friend so that code in the same assembly can reach the underlying print API object.
    ''' </summary>
    Friend ImpWin As New APIImpWINNT

    ''' <summary>
    ''' Read by the constructor to centre the text. Because it is Overridable, a subclass override
    ''' would be used there too.
    ''' </summary>
    Protected Overridable ReadOnly Property ANCHO_MAXIMO_TICKET() As Integer
        Get
            Return ANCHO_MAXIMO_LASER_A4
        End Get
    End Property


    Public Sub New(ByVal AnchoMaximo As Integer, ByVal MargenIzquierdo As Integer, ByVal SaltoDeLinea As Boolean)

        If MargenIzquierdo <= 0 Then

            ' `/` gives a Double that is rounded to Integer on assignment, using banker's
            ' rounding. For example, width 50 gives (70-50)/2 = 10 spaces, width 45 gives 12.5 →
            ' 12, and width 43 gives 13.5 → 14.
            _MargenIzquierdo = (ANCHO_MAXIMO_TICKET - AnchoMaximo) / 2

            'Controlo el resultado de la Division
            If _MargenIzquierdo < 0 Then
                ' A voucher wider than 70 characters would give a negative margin, so it is
                ' clamped to no padding.
                _MargenIzquierdo = 0
            End If

        Else

            _MargenIzquierdo = MargenIzquierdo

        End If

        _SaltoDeLinea = SaltoDeLinea

    End Sub

    Public Overridable Sub CortarPapel() Implements ITickeadora.CortarPapel
    End Sub

    Public Overridable Sub ImprimirCodBarras(ByVal CodBarra As CodBarrasTicket) Implements ITickeadora.ImprimirCodBarras
    End Sub

    Public Overridable Sub ImprimirImagen(ByVal Imagen As ImagenTicket) Implements ITickeadora.ImprimirImagen
    End Sub

    Public Overridable Sub ImprimirTexto(ByVal Texto As TextoTicket) Implements ITickeadora.ImprimirTexto
        ImpWin.Imprimir(Texto.Texto)
    End Sub

    Public Overridable Sub Inicializar(ByVal NombreImpresora As String) Implements ITickeadora.Inicializar
        ImpWin.Iniciar(NombreImpresora)
        ImprimirMargenIzquierdo()
    End Sub

    Public Overridable Sub SaltarLinea(ByVal Cantidad As Integer) Implements ITickeadora.SaltarLinea

        ' With SaltoDeLinea off, one break fewer is written, so SaltarLinea(1) writes no break at
        ' all and only re-emits the margin.
        If _SaltoDeLinea = True Then
            Cantidad = Cantidad
        Else
            Cantidad = Cantidad - 1
        End If

        While Cantidad > 0
            ' Each break is a space followed by CRLF.
            ImpWin.Imprimir(" " & vbCrLf)
            Cantidad = Cantidad - 1
        End While

        ' Emitted even when no break was written, so the next text always starts after the margin
        ' padding.
        ImprimirMargenIzquierdo()

    End Sub

    Private Sub ImprimirMargenIzquierdo()
        ' PadLeft on an empty string yields exactly _MargenIzquierdo spaces; a margin of 0 writes
        ' an empty string.
        ImpWin.Imprimir("".PadLeft(_MargenIzquierdo, " "c))
    End Sub

    Public Overridable Sub Terminar() Implements ITickeadora.Terminar
        ImpWin.Terminar()
    End Sub

End Class

''' <summary>
''' Uses a 44-character width for margin centering. It replaces barcode and logo output with ESC/POS
''' byte sequences sent through ImpWin.
''' </summary>
Friend Class TickeadoraBematech
    Inherits TickeadoraGenerica

    Protected Const ANCHO_MAXIMO_BEMATECH As Integer = 44

    Protected Overrides ReadOnly Property ANCHO_MAXIMO_TICKET() As Integer
        Get
            Return ANCHO_MAXIMO_BEMATECH
        End Get
    End Property

    Public Sub New(ByVal AnchoMaximo As Integer, ByVal MargenIzquierdo As Integer, ByVal SaltoDeLinea As Boolean)
        MyBase.New(AnchoMaximo, MargenIzquierdo, SaltoDeLinea)
    End Sub

    Public Overrides Sub ImprimirCodBarras(ByVal CodBarra As CodBarrasTicket)

        ' Only Code 128 produces output here.
        If CodBarra.TipoCodBarras = CodBarrasTicket.Tipo_CodBarras.Cod128 Then

            ImpWin.Imprimir(CrearCodBarras128(CodBarra.Texto, 2)) 'Escala 2

        ElseIf CodBarra.TipoCodBarras = CodBarrasTicket.Tipo_CodBarras.CodQR Then

        End If

    End Sub

    Public Overrides Sub ImprimirImagen(ByVal Imagen As ImagenTicket)
        If Not IsNothing(Imagen.Imagen) Then
            ImpWin.Imprimir(ConvertirImagenEscalaGrises(Imagen.Imagen))
        End If
    End Sub

    ''' <summary>
    ''' The sequence is ESC a 1 (centre), GS H 2 (readable text below the bars), GS h 60 (bar
    ''' height), GS w Escala (module width), then GS k 73 for Code 128. Its length byte counts the
    ''' data plus the two "{A" characters that select code set A; for example "12345" gives 7. ESC a
    ''' 0 returns to left alignment.
    ''' </summary>
    Private Function CrearCodBarras128(ByVal Texto As String, ByVal Escala As Integer) As String
        Dim cadena As String = vbCrLf

        cadena &= Chr(27) & "a" & Chr(1)
        cadena &= Chr(29) & "H" & Chr(2)
        cadena &= Chr(29) & "h" & Chr(60)

        cadena &= Chr(29) & "w" & Chr(Escala)

        cadena &= Chr(29) & "k" & "I" & Chr(Len(Texto) + 2) & "{" & "A" & Texto

        cadena &= Chr(27) & "a" & Chr(0)

        Return cadena

    End Function

    ''' <summary>
    ''' Builds ESC @ (printer reset), ESC a 1 (centre), the raster logo, then ESC a 0. BinaryWriter
    ''' writes chars in UTF-8 by default, so these codes below 128 each become one byte.
    ''' </summary>
    Private Shared Function ConvertirImagenEscalaGrises(ByVal bmpImagen As Bitmap) As Byte()

        Using imagePrinted As New MemoryStream()
            Using bw As BinaryWriter = New BinaryWriter(imagePrinted)
                bw.Write(ChrW(27))
                bw.Write(ChrW(64))
                bw.Write(ChrW(27))
                bw.Write(ChrW(97))
                bw.Write(ChrW(1))
                RenderLogo(bw, bmpImagen)
                bw.Write(ChrW(27))
                bw.Write(ChrW(97))
                bw.Write(ChrW(0))
                bw.Flush()
                bw.Close()

                ' MemoryStream.ToArray still works after the writer has closed the stream.
                Return imagePrinted.ToArray()
            End Using
        End Using

    End Function

    ''' <summary>
    ''' ESC 3 24 sets the line spacing to 24 dots so the stripes touch. Each stripe is ESC * 33
    ''' (24-dot double density) followed by the width as two little-endian bytes, then 3 bytes per
    ''' column. For example, a height of 50 gives stripes at offsets 0, 24 and 48, and the last
    ''' stripe's rows 50 to 71 print blank. ESC 3 32 sets the spacing to 32 dots when done.
    ''' </summary>
    Private Shared Sub RenderLogo(ByVal bw As BinaryWriter, ByVal bmpImagen As Bitmap)
        Dim datos As BitmapData = GetBitmapData(bmpImagen)
        Dim dots As BitArray = datos.Dots
        Dim widthBytes As Byte() = BitConverter.GetBytes(datos.Width)
        Dim offset As Integer = 0
        bw.Write(ChrW(27))
        bw.Write("3"c)
        bw.Write(CByte(24))

        While offset < datos.Height
            bw.Write(ChrW(27))
            bw.Write("*"c)
            bw.Write(CByte(33))
            bw.Write(widthBytes(0))
            bw.Write(widthBytes(1))

            For x As Integer = 0 To datos.Width - 1

                For k As Integer = 0 To 2
                    Dim slice As Byte = 0

                    For b As Integer = 0 To 7
                        ' The offset is always a multiple of 24, so the division is exact and y =
                        ' offset + 8k + b. For example, offset 24, k 2 and b 3 give row 43.
                        Dim y As Integer = CInt((((offset / 8) + k) * 8) + b)
                        Dim i As Integer = (y * datos.Width) + x
                        Dim v As Boolean = False

                        ' Rows below the image bottom fall past the end of the array and stay
                        ' white.
                        If i < dots.Length Then
                            v = dots(i)
                        End If

                        ' The top pixel of each 8-row group goes to the highest bit: b 0 sets 0x80
                        ' and b 7 sets 0x01.
                        slice = slice Or CByte(If(v, 1, 0) << (7 - b))
                    Next

                    bw.Write(slice)
                Next
            Next

            offset += 24
            bw.Write(ChrW(10))
        End While

        bw.Write(ChrW(27))
        bw.Write("3"c)
        bw.Write(CByte(32))
    End Sub

    ''' <summary>
    ''' Pixels are stored row by row at index y*Width+x, the same indexing RenderLogo reads back.
    ''' </summary>
    Private Shared Function GetBitmapData(ByVal bmpImagen As Bitmap) As BitmapData
        Dim threshold As Integer = 127
        Dim index As Integer = 0
        Dim dimensions As Long = bmpImagen.Width * bmpImagen.Height
        Dim dots As New BitArray(CInt(dimensions))

        For y As Integer = 0 To bmpImagen.Height - 1

            For x As Integer = 0 To bmpImagen.Width - 1
                Dim colorPixel As Color = bmpImagen.GetPixel(x, y)
                ' The weights are 0.3 for R, 0.59 for G and 0.11 for B. Pixels darker than 127
                ' print black. For example, pure red (255,0,0) gives 76 and prints black, while
                ' gray 128 prints white.
                Dim luminance As Integer = CInt(colorPixel.R * 0.3 + colorPixel.G * 0.59 + colorPixel.B * 0.11)
                dots(index) = (luminance < threshold)
                index += 1
            Next
        Next

        Return New BitmapData() With {.Dots = dots, .Height = bmpImagen.Height, .Width = bmpImagen.Width}
    End Function

    ''' <summary>
    ''' Carries the thresholded dots together with the bitmap's size from GetBitmapData to
    ''' RenderLogo.
    ''' </summary>
    Private Class BitmapData

        Public Property Dots() As BitArray
        Public Property Height() As Integer
        Public Property Width() As Integer
    End Class

End Class

''' <summary>
''' Uses a 42-character width for margin centering. Barcode and logo output work as in the Bematech
''' class, with the differences noted on each member.
''' </summary>
Friend Class TickeadoraEpson
    Inherits TickeadoraGenerica

    Protected Const ANCHO_MAXIMO_EPSON As Integer = 42

    Protected Overrides ReadOnly Property ANCHO_MAXIMO_TICKET() As Integer
        Get
            Return ANCHO_MAXIMO_EPSON
        End Get
    End Property

    Public Sub New(ByVal AnchoMaximo As Integer, ByVal MargenIzquierdo As Integer, ByVal SaltoDeLinea As Boolean)
        MyBase.New(AnchoMaximo, MargenIzquierdo, SaltoDeLinea)
    End Sub

    Public Overrides Sub ImprimirCodBarras(ByVal CodBarra As CodBarrasTicket)

        If CodBarra.TipoCodBarras = CodBarrasTicket.Tipo_CodBarras.Cod128 Then

            ' Code 128 is printed at module width 2; other barcode kinds produce no output.
            ImpWin.Imprimir(CrearCodBarras128(CodBarra.Texto, 2))

        ElseIf CodBarra.TipoCodBarras = CodBarrasTicket.Tipo_CodBarras.CodQR Then

        End If

    End Sub

    Public Overrides Sub ImprimirImagen(ByVal Imagen As ImagenTicket)
        If Not IsNothing(Imagen.Imagen) Then
            ImpWin.Imprimir(ConvertirImagenEscalaGrises(Imagen.Imagen))
        End If
    End Sub

    ''' <summary>
    ''' Unlike the Bematech version, this sends no GS H readable-text setting. It adds a zero
    ''' character after the barcode data, then the text itself as plain characters, before returning
    ''' to left alignment.
    ''' </summary>
    Private Function CrearCodBarras128(ByVal Texto As String, ByVal Escala As Integer) As String

        Dim cadena As String = vbCrLf

        'Alinear Centro
        cadena &= Chr(27) & "a" & Chr(1)

        'CODIGO DE BARRAS
        cadena &= Chr(29) & "h" & Chr(60)               'BARCODE HEIGHT DEFAULT 162 / Original 60
        cadena &= Chr(29) & "w" & Chr(Escala)                'BARCODE WIDTH DEFAULT 3

        'CODIGO DE BARRAS 128
        cadena &= Chr(29) & "k" & "I" & Chr(Len(Texto) + 2) & "{" & "A" & Texto & Chr(0)        'Cod128

        cadena &= Texto

        cadena &= Chr(27) & "a" & Chr(0)

        Return cadena

    End Function

    ''' <summary>
    ''' Same reset, centre, logo and left-align framing as the Bematech version, written one byte
    ''' per code.
    ''' </summary>
    Private Shared Function ConvertirImagenEscalaGrises(ByVal bmpImagen As Bitmap) As Byte()
        Using imagePrinted As New MemoryStream()
            Using bw As BinaryWriter = New BinaryWriter(imagePrinted)
                bw.Write(ChrW(27))
                bw.Write(ChrW(64))
                bw.Write(ChrW(27))
                bw.Write(ChrW(97))
                bw.Write(ChrW(1))
                RenderLogo(bw, bmpImagen)
                bw.Write(ChrW(27))
                bw.Write(ChrW(97))
                bw.Write(ChrW(0))
                bw.Flush()
                bw.Close()

                Return imagePrinted.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Same 24-dot stripe encoding as the Bematech version, but it finishes with ESC 3 60 rather
    ''' than 32, leaving a 60-dot line spacing afterwards.
    ''' </summary>
    Private Shared Sub RenderLogo(ByVal bw As BinaryWriter, ByVal bmpImagen As Bitmap)
        Dim datos As BitmapData = GetBitmapData(bmpImagen)
        Dim dots As BitArray = datos.Dots
        Dim widthBytes As Byte() = BitConverter.GetBytes(datos.Width)
        Dim offset As Integer = 0
        bw.Write(ChrW(27))
        bw.Write("3"c)
        bw.Write(CByte(24))

        While offset < datos.Height
            bw.Write(ChrW(27))
            bw.Write("*"c)
            bw.Write(CByte(33))
            bw.Write(widthBytes(0))
            bw.Write(widthBytes(1))

            For x As Integer = 0 To datos.Width - 1

                For k As Integer = 0 To 2
                    Dim slice As Byte = 0

                    For b As Integer = 0 To 7
                        ' The offset is a multiple of 24, so y = offset + 8k + b. For example,
                        ' offset 0, k 1 and b 0 give row 8.
                        Dim y As Integer = CInt((((offset / 8) + k) * 8) + b)
                        Dim i As Integer = (y * datos.Width) + x
                        Dim v As Boolean = False

                        If i < dots.Length Then
                            v = dots(i)
                        End If

                        ' Bit 7-b puts the topmost of the eight rows in the most significant bit.
                        slice = slice Or CByte(If(v, 1, 0) << (7 - b))
                    Next

                    bw.Write(slice)
                Next
            Next

            offset += 24
            bw.Write(ChrW(10))
        End While

        bw.Write(ChrW(27))
        bw.Write("3"c)
        bw.Write(CByte(60))
    End Sub

    ''' <summary>
    ''' Uses the same luminance weights and the same threshold of 127 as the Bematech version,
    ''' storing dots row by row at y*Width+x.
    ''' </summary>
    Private Shared Function GetBitmapData(ByVal bmpImagen As Bitmap) As BitmapData
        Dim threshold As Integer = 127
        Dim index As Integer = 0
        Dim dimensions As Long = bmpImagen.Width * bmpImagen.Height
        Dim dots As New BitArray(CInt(dimensions))

        For y As Integer = 0 To bmpImagen.Height - 1

            For x As Integer = 0 To bmpImagen.Width - 1
                Dim colorPixel As Color = bmpImagen.GetPixel(x, y)
                Dim luminance As Integer = CInt(colorPixel.R * 0.3 + colorPixel.G * 0.59 + colorPixel.B * 0.11)
                dots(index) = (luminance < threshold)
                index += 1
            Next
        Next

        Return New BitmapData() With {.Dots = dots, .Height = bmpImagen.Height, .Width = bmpImagen.Width}
    End Function

    ''' <summary>
    ''' Holds the dot array and the image size passed from GetBitmapData to RenderLogo.
    ''' </summary>
    Private Class BitmapData

        Public Property Dots() As BitArray
        Public Property Height() As Integer
        Public Property Width() As Integer
    End Class

End Class
