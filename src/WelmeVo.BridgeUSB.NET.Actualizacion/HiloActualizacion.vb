Imports WelmeVo.Common.Cryptography

''' <summary>
''' Worker thread that asks the update service for a version newer than the running one, downloads
''' it (NAME_VVVVVV.zip, and NAME_VVVVVV.sgn when TipoActualizacion is 1) into the folder the
''' launcher reads, offers it to the bridge and hands over to the launcher to apply it.
''' The HTTP requests and replies are described in the README (section "Updates").
''' </summary>
Public Class HiloActualizacion

    ''' <summary>
    ''' Raised with False by Descargar once a download is complete, and with True by VerificarHora
    ''' when the set minute arrives or the delay before asking again runs out.
    ''' </summary>
    Public Event HayActualizacionDisponibleEventHandler(HoraEncontrada As Boolean)
    ''' <summary>
    ''' Raised by Comprobar only when the reply has a modo line; the hora value is passed as "" when
    ''' the reply has none.
    ''' </summary>
    Public Event GuardarDatosActualizacionHandler(ModoAplicaActualizacion As Integer, HoraAplicaActualizacion As String)
    Public Event GrabarLog(strMensaje As String, ex As Exception)
    ''' <summary>
    ''' Raised only when the check request itself fails; failures to download or confirm are only
    ''' logged.
    ''' </summary>
    Public Event AvisoDeFalloEnConexion()

    ''' <summary>Terminal connected to the bridge, sent with each request ("" when none).</summary>
    Public Property DisEmpCod As String = String.Empty
    ''' <summary>
    ''' Like DisEmpCod, sent URL-escaped through Parametros, with Nothing sent as "".
    ''' </summary>
    Public Property DisTermCod As String = String.Empty
    Public Property DisNroSerie As String = String.Empty

    ''' <summary>
    ''' Compared with the offered version through Val, so "000120" and "120" count as equal.
    ''' </summary>
    Private ReadOnly _VersionActual As String
    Private ReadOnly _UrlServicioComprobacion As String
    Private ReadOnly _UrlServicioDescarga As String
    ''' <summary>
    ''' Used twice: as the interval between server checks in Ciclo and as the delay before asking
    ''' the person again.
    ''' </summary>
    Private ReadOnly _MiliSegsReEncuesta As Integer
    Private ReadOnly _CarpetaDescarga As String
    Private ReadOnly _NombreProgramaBridge As String
    Private ReadOnly _NombreProgramaLauncher As String
    Private ReadOnly _MiliSegsDelayLauncher As Integer
    ''' <summary>
    ''' Not ReadOnly because Comprobar replaces it with the modo value from each reply that has one.
    ''' </summary>
    Private _ModoAplicarActualizacion As Integer
    Private ReadOnly _UrlServicioConfirmacion As String
    ''' <summary>
    ''' 1 means a .sgn is downloaded and verified against _ClavePublica; any other value downloads
    ''' the .zip alone.
    ''' </summary>
    Private ReadOnly _TipoActualizacion As Integer
    Private ReadOnly _ClavePublica As String

    ''' <summary>
    ''' Signalled by Terminar; Ciclo waits on it between passes, so stopping takes at most one wait
    ''' of espera ms.
    ''' </summary>
    Private ReadOnly _Terminar As New ManualResetEvent(False)
    Private _Hilo As Thread
    ''' <summary>
    ''' Empty until a download completes; once set, Ciclo stops checking the server and only watches
    ''' the time, and nothing in this class clears it.
    ''' </summary>
    Private _VersionDescargada As String = String.Empty
    ''' <summary>
    ''' Only its hours and minutes are compared; Nothing turns the daily prompt off.
    ''' </summary>
    Private _HoraAplicar As TimeSpan? = Nothing
    ''' <summary>
    ''' Date of the last daily prompt, so the prompt fires once even though its minute spans many
    ''' passes of the loop.
    ''' </summary>
    Private _UltimoDiaAplicado As Date = Date.MinValue
    ''' <summary>
    ''' Moment to ask the person again; Nothing means no question is pending.
    ''' </summary>
    Private _ProximaEncuestaUsuario As Date? = Nothing

    Public Sub New(VersionActual As String, UrlServicioComprobacion As String, UrlServicioDescarga As String,
                   MiliSegsReEncuesta As Integer, CarpetaDescarga As String, NombreProgramaBridge As String,
                   NombreProgramaLauncher As String, MiliSegsDelayLauncher As Integer, ModoAplicarActualizacion As Integer,
                   UrlServicioConfirmacion As String, TipoActualizacion As Integer, ClavePublica As String)
        _VersionActual = VersionActual
        _UrlServicioComprobacion = UrlServicioComprobacion
        _UrlServicioDescarga = UrlServicioDescarga
        _MiliSegsReEncuesta = MiliSegsReEncuesta
        ' The launcher reads the same folder under CommonApplicationData.
        _CarpetaDescarga = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), CarpetaDescarga)
        _NombreProgramaBridge = NombreProgramaBridge
        _NombreProgramaLauncher = NombreProgramaLauncher
        _MiliSegsDelayLauncher = MiliSegsDelayLauncher
        _ModoAplicarActualizacion = ModoAplicarActualizacion
        _UrlServicioConfirmacion = UrlServicioConfirmacion
        _TipoActualizacion = TipoActualizacion
        _ClavePublica = ClavePublica
    End Sub

    Public Sub Iniciar()
        ' Reset lets Iniciar run again after Terminar has signalled the event.
        _Terminar.Reset()
        ' A background thread does not keep the process alive when the bridge exits.
        _Hilo = New Thread(AddressOf Ciclo) With {.IsBackground = True, .Name = "HiloActualizacion"}
        _Hilo.Start()
    End Sub

    Public Sub Terminar()
        _Terminar.Set()
        ' The Join is skipped when called from the worker itself (for example, from an event
        ' handler), because the thread cannot wait for itself; otherwise it waits up to 5 s.
        If _Hilo IsNot Nothing AndAlso _Hilo IsNot Thread.CurrentThread Then _Hilo.Join(5000)
    End Sub

    ''' <summary>True hands over to the launcher, which stops the bridge, applies the download and starts it again.</summary>
    Public Sub SetAplicarAhora(Aplicar As Boolean)
        If Aplicar Then
            ' Both pending prompts are cleared so the person is not asked again while the launcher
            ' takes over.
            _HoraAplicar = Nothing
            _ProximaEncuestaUsuario = Nothing
            IniciarLauncher()
        End If
    End Sub

    ''' <summary>Hora as "HH:mm": during that minute HayActualizacionDisponibleEventHandler(True) is raised, once a day.</summary>
    Public Sub SetHoraAplicarActualizacion(Hora As String)
        Dim valor As TimeSpan
        ' For example, "14:30" gives Hours 14 and Minutes 30; on an invalid value the previous
        ' hour is kept.
        If TimeSpan.TryParse(Hora, valor) Then
            _HoraAplicar = valor
        Else
            RaiseEvent GrabarLog("Hora para aplicar la actualizacion no valida: " & Hora, New FormatException(Hora))
        End If
    End Sub

    ''' <summary>The person declined: ask again (HayActualizacionDisponibleEventHandler(True)) after MiliSegsReEncuesta.</summary>
    Public Sub IniciarCicloEncuestaUsuario()
        ' For example, with 600000 ms the question is raised again ten minutes later, on the first
        ' VerificarHora pass after that moment.
        _ProximaEncuestaUsuario = Now.AddMilliseconds(_MiliSegsReEncuesta)
    End Sub

    Public Sub ReiniciarBridge()
        ' Starts the launcher like SetAplicarAhora(True), but leaves any pending prompts in place.
        IniciarLauncher()
    End Sub

    Private Sub IniciarLauncher()
        Try
            Dim proceso As New Process()
            ' The launcher is expected beside the running executable; its configured name has no
            ' extension.
            proceso.StartInfo.FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, _NombreProgramaLauncher & ".exe")
            ' The launcher receives the delay in milliseconds as its only argument.
            proceso.StartInfo.Arguments = _MiliSegsDelayLauncher.ToString()
            proceso.StartInfo.UseShellExecute = True
            proceso.StartInfo.CreateNoWindow = True
            proceso.Start()
        Catch ex As Exception
            RaiseEvent GrabarLog("No se pudo iniciar el launcher " & _NombreProgramaLauncher, ex)
        End Try
    End Sub

    Private Sub Ciclo()
        ' Date.MinValue makes the first pass check the server at once.
        Dim proximaComprobacion As Date = Date.MinValue
        ' Clamped to 50–1000 ms: 600000 gives 1000 and 20 gives 50, so the one-minute window in
        ' VerificarHora cannot be skipped and stopping stays quick.
        Dim espera As Integer = Math.Min(1000, Math.Max(50, _MiliSegsReEncuesta))
        Do
            If Now >= proximaComprobacion Then
                ' The next check is timed from the start of this pass, so time spent in slow
                ' requests counts toward the interval.
                proximaComprobacion = Now.AddMilliseconds(_MiliSegsReEncuesta)
                ' Confirmation runs first, so a bridge just restarted on a new version reports it
                ' before it looks for another.
                ConfirmarActualizacion()
                ' Once a version is downloaded, confirmation still runs on each check pass, but no
                ' further checks are made.
                If _VersionDescargada = String.Empty Then Comprobar()
            End If
            ' Runs on every pass, not only on check passes, so the set minute is caught within
            ' about one second.
            If _VersionDescargada <> String.Empty Then VerificarHora()
        Loop Until _Terminar.WaitOne(espera)
    End Sub

    Private Sub VerificarHora()
        Dim ahora As Date = Now
        ' Example: with 02:15 set, a pass at 02:15:00.4 fires and stores today's date, and later
        ' passes until 02:15:59 skip because that date matches.
        If _HoraAplicar.HasValue AndAlso ahora.Date <> _UltimoDiaAplicado AndAlso
           ahora.Hour = _HoraAplicar.Value.Hours AndAlso ahora.Minute = _HoraAplicar.Value.Minutes Then
            _UltimoDiaAplicado = ahora.Date
            RaiseEvent HayActualizacionDisponibleEventHandler(True)
        End If
        ' Fires once: the moment is cleared before the event, so another question needs a new call
        ' to IniciarCicloEncuestaUsuario.
        If _ProximaEncuestaUsuario.HasValue AndAlso ahora >= _ProximaEncuestaUsuario.Value Then
            _ProximaEncuestaUsuario = Nothing
            RaiseEvent HayActualizacionDisponibleEventHandler(True)
        End If
    End Sub

    Private Function Parametros() As String
        ' Each value is escaped, so an empresa of "A B" is sent as "A%20B".
        Return "programa=" & Uri.EscapeDataString(_NombreProgramaBridge) &
            "&empresa=" & Uri.EscapeDataString(If(DisEmpCod, "")) &
            "&terminal=" & Uri.EscapeDataString(If(DisTermCod, "")) &
            "&serie=" & Uri.EscapeDataString(If(DisNroSerie, ""))
    End Function

    Private Shared Function ConSeparador(url As String) As String
        Return url & If(url.Contains("?"), "&", "?")
    End Function

    ''' <summary>Check request: GET UrlServicioComprobacion?version=..&amp;programa=..; reply lines version=, modo=, hora=.</summary>
    Private Sub Comprobar()
        Dim respuesta As String
        Try
            Using cliente As New WebClient()
                respuesta = cliente.DownloadString(ConSeparador(_UrlServicioComprobacion) & "version=" & _VersionActual & "&" & Parametros())
            End Using
        Catch ex As Exception
            RaiseEvent GrabarLog("No se pudo consultar el servicio de actualizaciones " & _UrlServicioComprobacion, ex)
            RaiseEvent AvisoDeFalloEnConexion()
            Return
        End Try

        Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Splitting on both CR and LF and dropping empty entries accepts CRLF, LF or CR line
        ' endings.
        For Each linea As String In respuesta.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim pos As Integer = linea.IndexOf("="c)
            ' The key is the text before the first '=' and the value is everything after it, both
            ' trimmed; lines without '=', or starting with it, are skipped, and a repeated key
            ' keeps its last value.
            If pos > 0 Then valores(linea.Substring(0, pos).Trim()) = linea.Substring(pos + 1).Trim()
        Next

        If valores.ContainsKey("modo") Then
            ' Val reads the leading number, so "2" gives 2 and a non-numeric value gives 0.
            _ModoAplicarActualizacion = Val(valores("modo"))
            RaiseEvent GuardarDatosActualizacionHandler(_ModoAplicarActualizacion, If(valores.ContainsKey("hora"), valores("hora"), String.Empty))
        End If

        Dim version As String = String.Empty
        valores.TryGetValue("version", version)
        ' Example: running "000120" and offered "000125" gives 125 > 120, so the update is
        ' downloaded; an offer of "000120" or lower, or no version line, returns.
        If String.IsNullOrEmpty(version) OrElse Val(version) <= Val(_VersionActual) Then Return

        Descargar(version)
    End Sub

    ''' <summary>Download request: GET UrlServicioDescarga?archivo=NAME_VVVVVV.zip (and .sgn); reply the file's bytes.</summary>
    Private Sub Descargar(version As String)
        ' For program "Bridge" and version "000125", the files are Bridge_000125.zip and
        ' Bridge_000125.sgn.
        Dim nombre As String = _NombreProgramaBridge & "_" & version
        Dim archivoZip As String = Path.Combine(_CarpetaDescarga, nombre & ".zip")
        Dim archivoFirma As String = Path.Combine(_CarpetaDescarga, nombre & ".sgn")
        Try
            Directory.CreateDirectory(_CarpetaDescarga)
            Using cliente As New WebClient()
                If _TipoActualizacion = 1 Then
                    ' The signature is downloaded first, so a failure here throws before the .zip
                    ' is fetched.
                    cliente.DownloadFile(ConSeparador(_UrlServicioDescarga) & "archivo=" & Uri.EscapeDataString(nombre & ".sgn"), archivoFirma)
                End If
                cliente.DownloadFile(ConSeparador(_UrlServicioDescarga) & "archivo=" & Uri.EscapeDataString(nombre & ".zip"), archivoZip)
            End Using

            ' The launcher checks the same signature (file name included) before applying.
            If _TipoActualizacion = 1 AndAlso
               Not New CifradoRSA().VerifyFile(archivoZip, File.ReadAllText(archivoFirma), _ClavePublica, True) Then
                ' Both files are removed so the launcher has nothing to apply; _VersionDescargada
                ' stays empty, so a later check downloads again.
                File.Delete(archivoZip)
                File.Delete(archivoFirma)
                RaiseEvent GrabarLog("Firma no valida, actualizacion rechazada: " & nombre & ".zip",
                                     New Security.SecurityException("La firma de " & nombre & ".zip no coincide con " & _ClavePublica))
                Return
            End If

            ' Remembered so that the bridge, once running this version, confirms it.
            File.WriteAllText(ArchivoConfirmacion(), version)
        Catch ex As Exception
            ' Any network, disk or signature-reading error ends here with _VersionDescargada still
            ' empty, so the next check tries again.
            RaiseEvent GrabarLog("Error descargando la actualizacion " & nombre, ex)
            Return
        End Try

        ' Set only once the .zip, any signature and the confirmation file are all written.
        _VersionDescargada = version
        RaiseEvent HayActualizacionDisponibleEventHandler(False)
    End Sub

    Private Function ArchivoConfirmacion() As String
        ' One file per program in the download folder, holding the version last downloaded.
        Return Path.Combine(_CarpetaDescarga, _NombreProgramaBridge & ".confirmar")
    End Function

    ''' <summary>Confirmation request: GET UrlServicioConfirmacion?version=..&amp;programa=.. once the fetched version runs.</summary>
    Private Sub ConfirmarActualizacion()
        Dim archivo As String = ArchivoConfirmacion()
        Try
            ' Confirms only when the running version equals the recorded one, that is, after the
            ' launcher has applied it; while the older version still runs, the file is left.
            If Not File.Exists(archivo) OrElse File.ReadAllText(archivo).Trim() <> _VersionActual Then Return
            Using cliente As New WebClient()
                ' The reply body is ignored; only whether the request succeeds matters.
                cliente.DownloadString(ConSeparador(_UrlServicioConfirmacion) & "version=" & _VersionActual & "&" & Parametros())
            End Using
            ' Deleted only after a successful request, so confirmation is sent once; after a
            ' failure the file stays and is retried on each check pass.
            File.Delete(archivo)
        Catch ex As Exception
            RaiseEvent GrabarLog("No se pudo confirmar la actualizacion " & _VersionActual, ex)
        End Try
    End Sub

End Class
