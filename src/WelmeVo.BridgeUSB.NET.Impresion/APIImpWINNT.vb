''' <summary>
''' Sends one raw job to a printer through the Windows spooler (winspool.drv): Iniciar opens the
''' printer and starts the document, each Imprimir writes its bytes unchanged and Terminar ends
''' the document and closes the printer.
''' </summary>
Friend Class APIImpWINNT

    ''' <summary>
    ''' Sequential ANSI layout matches the spooler's DOC_INFO_1A structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Class DOCINFOA
        Public pDocName As String
        Public pOutputFile As String
        Public pDataType As String
    End Class

    <DllImport("winspool.drv", EntryPoint:="OpenPrinterA", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
    Private Shared Function OpenPrinter(ByVal szPrinter As String, ByRef hPrinter As IntPtr, ByVal pd As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", EntryPoint:="StartDocPrinterA", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
    Private Shared Function StartDocPrinter(ByVal hPrinter As IntPtr, ByVal level As Integer, <[In]()> ByVal di As DOCINFOA) As Boolean
    End Function

    <DllImport("winspool.drv", SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function StartPagePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function WritePrinter(ByVal hPrinter As IntPtr, ByVal pBytes As Byte(), ByVal dwCount As Integer, ByRef dwWritten As Integer) As Boolean
    End Function

    <DllImport("winspool.drv", SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function EndPagePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function EndDocPrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function ClosePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Set by Iniciar and reset to IntPtr.Zero by Terminar; Imprimir writes to it, so Iniciar must
    ''' come first.
    ''' </summary>
    Private _hImpresora As IntPtr = IntPtr.Zero

    Public Sub Iniciar(ByVal NombreImpresora As String)
        If Not OpenPrinter(NombreImpresora, _hImpresora, IntPtr.Zero) Then
            Throw New Win32Exception(Marshal.GetLastWin32Error, "No se pudo abrir la impresora " & NombreImpresora)
        End If
        ' Level 1 selects DOC_INFO_1; the RAW data type makes the spooler pass the bytes, printer
        ' commands included, straight to the printer.
        If Not StartDocPrinter(_hImpresora, 1, New DOCINFOA With {.pDocName = "Voucher", .pDataType = "RAW"}) OrElse Not StartPagePrinter(_hImpresora) Then
            ' The error code is read before ClosePrinter, which could replace the last Win32
            ' error.
            Dim err As Integer = Marshal.GetLastWin32Error
            ClosePrinter(_hImpresora)
            Throw New Win32Exception(err, "No se pudo iniciar la impresion en " & NombreImpresora)
        End If
    End Sub

    ''' <summary>
    ''' Text goes out in the ANSI code page that Chr uses, one byte per character.
    ''' </summary>
    Public Sub Imprimir(ByVal Texto As String)
        ' For example, with code page 1252 "ñ" becomes a single byte.
        Imprimir(Encoding.GetEncoding(CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetBytes(Texto))
    End Sub

    Public Sub Imprimir(ByVal Datos As Byte())
        Dim escritos As Integer
        If Not WritePrinter(_hImpresora, Datos, Datos.Length, escritos) Then
            Throw New Win32Exception(Marshal.GetLastWin32Error)
        End If
    End Sub

    Public Sub Terminar()
        ' Ends the page and the document, then closes the printer, in the reverse order of
        ' Iniciar; return values are ignored, so the handle is always reset.
        EndPagePrinter(_hImpresora)
        EndDocPrinter(_hImpresora)
        ClosePrinter(_hImpresora)
        _hImpresora = IntPtr.Zero
    End Sub

End Class
