' STAND-IN, not part of the product: a small HTTP server on loopback that takes the place of the
' update services the bridge calls (check, download, confirmation), so HiloActualizacion can run.
' It serves the versions it finds in a folder (NAME_VVVVVV.zip and NAME_VVVVVV.sgn), answers a
' check by comparing versions, sends the apply mode and hour given on its command line, and prints
' each confirmation. Protocol: README, section "Updates".
'   mono ServidorActualizaciones.exe PUERTO CARPETA [MODO] [HORA]
Public Class ServidorActualizaciones

    Private ReadOnly _Escucha As New HttpListener()
    Private ReadOnly _Carpeta As String
    Private ReadOnly _Modo As Integer
    Private ReadOnly _Hora As String

    Public Sub New(Puerto As Integer, Carpeta As String, Modo As Integer, Hora As String)
        _Escucha.Prefixes.Add("http://127.0.0.1:" & Puerto & "/")
        _Carpeta = Carpeta
        _Modo = Modo
        _Hora = Hora
    End Sub

    Public Shared Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("Uso: ServidorActualizaciones PUERTO CARPETA [MODO] [HORA]")
            Return 1
        End If
        Dim servidor As New ServidorActualizaciones(CInt(args(0)), args(1), If(args.Length > 2, CInt(args(2)), 1), If(args.Length > 3, args(3), ""))
        servidor.Iniciar()
        Console.WriteLine("Servidor de actualizaciones en http://127.0.0.1:" & args(0) & "/ (comprobarV2, descargar, confirmar)")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function

    Public Sub Iniciar()
        _Escucha.Start()
        Dim hilo As New Threading.Thread(AddressOf Escuchar) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Public Sub Detener()
        _Escucha.Close()
    End Sub

    Private Sub Escuchar()
        Do
            Dim contexto As HttpListenerContext
            Try
                contexto = _Escucha.GetContext()
            Catch ex As Exception
                Return
            End Try
            Try
                Atender(contexto)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
            Finally
                contexto.Response.Close()
            End Try
        Loop
    End Sub

    Private Sub Atender(contexto As HttpListenerContext)
        Dim ruta As String = contexto.Request.Url.AbsolutePath.ToLowerInvariant()
        Dim consulta = contexto.Request.QueryString
        Dim cuerpo As Byte()
        If ruta.StartsWith("/comprobar") Then
            ' The newest PROGRAMA_VVVVVV.zip above the version asked about, if any.
            Dim actual As Integer = CInt(Val(consulta("version")))
            Dim mejor As Integer = 0
            For Each archivo As String In Directory.GetFiles(_Carpeta, consulta("programa") & "_*.zip")
                Dim nombre As String = Path.GetFileNameWithoutExtension(archivo)
                Dim v As Integer = CInt(Val(nombre.Substring(nombre.LastIndexOf("_"c) + 1)))
                If v > actual AndAlso v > mejor Then mejor = v
            Next
            cuerpo = Text.Encoding.UTF8.GetBytes("version=" & If(mejor > 0, mejor.ToString("000000"), "") & vbLf &
                                                 "modo=" & _Modo & vbLf & "hora=" & _Hora & vbLf)
        ElseIf ruta.StartsWith("/descargar") Then
            Dim archivo As String = Path.Combine(_Carpeta, Path.GetFileName(If(consulta("archivo"), "")))
            If Not File.Exists(archivo) Then
                contexto.Response.StatusCode = 404
                Return
            End If
            cuerpo = File.ReadAllBytes(archivo)
        ElseIf ruta.StartsWith("/confirmar") Then
            Console.WriteLine("Confirmacion: " & contexto.Request.Url.Query)
            cuerpo = Text.Encoding.UTF8.GetBytes("OK")
        Else
            contexto.Response.StatusCode = 404
            Return
        End If
        contexto.Response.OutputStream.Write(cuerpo, 0, cuerpo.Length)
    End Sub

End Class
