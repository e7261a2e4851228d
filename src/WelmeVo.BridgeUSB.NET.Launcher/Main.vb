Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.Xml
Imports System.Configuration

Module Main

    ''' <summary>
    ''' The folder the launcher started from; the bridge executable, the public key file and the
    ''' cryptography DLL are all located relative to it.
    ''' </summary>
    Private WorkingDirectory = Application.StartupPath
    ''' <summary>
    ''' Name of the folder under the machine-wide application data folder that holds the update
    ''' zips, their .sgn signature files and the backup folder.
    ''' </summary>
    Public NombreCarpetaDescarga As String = "TransactBridgeActualizaciones"

    ''' <summary>
    ''' Set by Main before any update or backup routine runs; every one of those routines builds its
    ''' paths from this value.
    ''' </summary>
    Private DirectorioActualizacion As String = String.Empty
    ''' <summary>
    ''' Read from the launcher's own appSettings when the module initialises; it serves both as the
    ''' executable's base name and as the process name that MatarBridge kills.
    ''' </summary>
    Private BridgeProgram As String = ConfigurationManager.AppSettings.Get("BridgePrograma")
    ''' <summary>
    ''' Set by Main to the full path of the bridge executable, and used later by IniciarBridge and
    ''' getConfigFileBridgePath.
    ''' </summary>
    Private BridgeExe As String = ""

    <STAThread>
    Public Function Main(ByVal args As String()) As Integer
        Try
            Dim demora As Integer = 0
            If args.Length > 0 Then
                ' Val reads the leading digits of the first argument as milliseconds, so "2000"
                ' waits two seconds, while a non-numeric argument gives 0 and no wait at all.
                demora = Val(args.First())
            End If

            If demora <> 0 Then
                Threading.Thread.Sleep(demora)
            End If

            DirectorioActualizacion = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & Path.DirectorySeparatorChar & NombreCarpetaDescarga

            'CHEQUEO DE CONFIGURACION
            If IsNothing(BridgeProgram) Then
                MessageBox.Show("Error de configuración BridgePrograma no seteado." & Chr(13) & Chr(10) & "Por favor llamar a Northwind Sistemas", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return 1
            End If

            'CARGA DE PROPIEDADES BRIDGE
            BridgeExe = WorkingDirectory & Path.DirectorySeparatorChar & BridgeProgram & ".exe"
            ' GetVersionInfo throws FileNotFoundException when the executable is absent, and that
            ' exception reaches the Catch below.
            Dim bridgeFileInfo = FileVersionInfo.GetVersionInfo(BridgeExe)
            If IsNothing(bridgeFileInfo) Then
                MessageBox.Show("Error de configuración " + BridgeExe + " no puede ser localizado." & Chr(13) & Chr(10) & "Por favor llamar a Northwind Sistemas", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return 1
            End If

            ' A leftover backup folder means an earlier install stopped between CrearBackupBridge
            ' and BorrarBackup, so the previous files are put back first. The bridge is killed
            ' beforehand so that its files are not locked.
            If HayBackup() Then
                MatarBridge()
                RestaurarBackup()
                BorrarBackup()
            End If

            Dim versionActualBridge As String = FormatearVersionBridge(bridgeFileInfo.FileVersion)

            ' This step may replace files in the startup folder, so it must run before
            ' IniciarBridge for the new version to be the one launched.
            ProcesarActualizacion(versionActualBridge)

            'INICIO SISTEMA BRIDGE
            IniciarBridge()

            Return 0

        Catch ex As Exception
            MessageBox.Show("Error " & ex.Message & Chr(13) & Chr(10) & "Por favor llamar a Northwind Sistemas", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return 1
    End Function

    Private Function FormatearVersionBridge(version As String) As String

        Dim versionReemplazada = version
        If Not String.IsNullOrEmpty(versionReemplazada) Then
            versionReemplazada = versionReemplazada.Replace(",", ".")
        End If
        Dim arrayVersionParseo As String() = versionReemplazada.Split("."c)
        Dim versionParseada As String = "000000"

        'As we take as reference only number build and revision,
        'we are verifying that it comes with this information
        If arrayVersionParseo.Length = 4 Then
            versionParseada = arrayVersionParseo(1).Trim().PadLeft(2, "0"c) & _
                arrayVersionParseo(2).Trim().PadLeft(2, "0"c) & _
                arrayVersionParseo(3).Trim().PadLeft(2, "0"c)
        End If

        Return versionParseada

    End Function

    ''' <summary>
    ''' Deletes update zips that are not newer than the installed version and picks the newest
    ''' remaining one. If its signature is accepted, it kills the bridge, extracts the zip, backs up
    ''' the current files, copies the new ones in, and then removes the temporary files.
    ''' </summary>
    Private Sub ProcesarActualizacion(versionActualBridge As String)

        'Set path
        Dim directoryUpdate = New DirectoryInfo(DirectorioActualizacion)

        'Check directory exists
        If Not directoryUpdate.Exists Then
            Return
        End If

        'Get zips in folder, only save the larger
        Dim zipFiles As FileInfo() = directoryUpdate.GetFiles("*.zip")
        Dim selectedZipFileInfo As FileInfo = Nothing


        'Verify any other zip than selectedZipFile are not in the backup
        Dim verName As String
        Dim verNameFile As String
        ' Starting from the installed version means only strictly newer zips can be selected; the
        ' loop keeps the maximum seen so far.
        Dim verSelected As String = versionActualBridge
        For Each item As FileInfo In zipFiles
            ' The suffix is taken after the first underscore anywhere in the full path. For
            ' example, ...\Bridge_040106.zip gives "040106".
            verName = item.FullName.Remove(item.FullName.IndexOf(".zip"))
            verNameFile = verName.Substring(verName.IndexOf("_") + 1)
            'A zip not named NAME_VVVVVV.zip is not an update: it is left alone
            If verNameFile.Length <> 6 OrElse Not IsNumeric(verNameFile) Then
                Continue For
            End If
            ' If the installed version is 040105, then 030000 and 040105 are deleted, 040106 and
            ' 040200 are kept, and 040200 is selected. Newer zips that are not selected stay on
            ' disk.
            If CompararVersion(verNameFile, versionActualBridge) <= 0 Then
                My.Computer.FileSystem.DeleteFile(item.FullName)
                Continue For
            ElseIf CompararVersion(verNameFile, verSelected) > 0 Then
                selectedZipFileInfo = item
                verSelected = verNameFile
            End If
        Next

        'Verificamos que haya un archivo
        If Not IsNothing(selectedZipFileInfo) Then

            'Probamos si el archivo esta firmado correctamente
            If ValidarFirmaArchivo(selectedZipFileInfo) Then

                'Matamos el bridge
                MatarBridge()

                'Establecemos nombres
                Dim nombreSubdirectorio As String = selectedZipFileInfo.Name.Remove(selectedZipFileInfo.Name.IndexOf(".zip"))
                ' The extraction folder is named after the zip without its extension. It is
                ' emptied first so that files left over from an earlier attempt are not copied.
                Dim subdirectorio As String = directoryUpdate.FullName & Path.DirectorySeparatorChar & nombreSubdirectorio

                'El contenido del zip se extrae en un subdirectorio dada su contenido
                If My.Computer.FileSystem.DirectoryExists(subdirectorio) Then
                    My.Computer.FileSystem.DeleteDirectory(subdirectorio, FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If

                ' Descomprimir deletes the zip in its Finally block, so the zip is gone even when
                ' extraction fails.
                Descomprimir(DirectorioActualizacion & Path.DirectorySeparatorChar & selectedZipFileInfo.Name, subdirectorio)

                'Iniciamos la actualizacion
                CrearBackupBridge()

                Dim directorioActualizar As New DirectoryInfo(subdirectorio)
                Dim directorioDestino As String = Application.StartupPath

                'Obtenemos los archivos
                Dim archivos As FileInfo() = directorioActualizar.GetFiles()
                Try
                    For Each item As FileInfo In archivos
                        My.Computer.FileSystem.CopyFile(item.FullName, directorioDestino & Path.DirectorySeparatorChar & item.Name, True)
                    Next

                    ' Removing the backup after a full copy stops the next start from rolling the
                    ' update back.
                    BorrarBackup()
                Catch ex As Exception
                    ' A failed copy puts the previous files back and the exception is not
                    ' rethrown, so Main still starts the bridge. Only a failure inside
                    ' RestaurarBackup reaches Main.
                    RestaurarBackup()
                    BorrarBackup()
                End Try

                'Borramos el subdirectorio
                If My.Computer.FileSystem.DirectoryExists(subdirectorio) Then
                    My.Computer.FileSystem.DeleteDirectory(subdirectorio, FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If

                ' The signature file is deleted along with the zip, which Descomprimir has already
                ' removed.
                Dim rutaABorrar = selectedZipFileInfo.FullName.Substring(0, selectedZipFileInfo.FullName.LastIndexOf(".")) & ".sgn"
                If System.IO.File.Exists(rutaABorrar) Then
                    System.IO.File.Delete(rutaABorrar)
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns True without checking unless TipoActualizacion resolves to 1. Otherwise it loads
    ''' CifradoRSA late-bound from the DLL's bytes and returns the result of VerifyFile, called with
    ''' the zip path, the signature text, the key path and True.
    ''' </summary>
    Private Function ValidarFirmaArchivo(archivoZip As FileInfo) As Boolean

        Dim tipoActualizacion = ObtenerTipoActualizacion()

        If tipoActualizacion = 1 Then

            'Establecemos parametros
            Dim clavePublicaPath As String = WorkingDirectory & Path.DirectorySeparatorChar & ObtenerArchivoClavePublica()
            ' The signature file sits beside the zip with the same base name, so Bridge_040106.zip
            ' pairs with Bridge_040106.sgn.
            Dim archivoFirma As String = archivoZip.FullName.Substring(0, archivoZip.FullName.LastIndexOf(".")) & ".sgn"
            Dim assemblyCriptoPath As Object = WorkingDirectory & Path.DirectorySeparatorChar & "WelmeVo.Common.Cryptography.dll" 'clase CifradoRSA
            Dim nombreInstanciaCifrado As String = "WelmeVo.Common.Cryptography.CifradoRSA"

            'Si no existe la clave publica no firmamos
            If Not File.Exists(clavePublicaPath) Then
                Throw New Exception("ERROR ACTUALIZANDO BRIDGE. ARCHIVO DE CLAVE PUBLICA NO ENCONTRADO")
            End If

            'Si no existe la firma no firmamos
            If Not File.Exists(archivoFirma) Then
                Throw New Exception("ERROR ACTUALIZANDO BRIDGE. ARCHIVO DE FIRMA NO ENCONTRADO")
            End If

            'Carga de assambly de CifradoRSA
            Dim assemblyData As Byte() = File.ReadAllBytes(assemblyCriptoPath)
            ' Loading from a byte array means the DLL file on disk is not kept open by this
            ' process.
            Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.Load(assemblyData)
            Dim type As Type = assembly.GetType(nombreInstanciaCifrado, True)
            Dim instanciaCifradoRSA As Object = Activator.CreateInstance(type)

            'Levantamos el hash
            Dim firmaDigital As String = File.ReadAllText(archivoFirma)

            'Validamos la firma
            Dim filesign As Boolean = instanciaCifradoRSA.VerifyFile(archivoZip.FullName, firmaDigital, clavePublicaPath, True)

            Return filesign

        End If

        Return True

    End Function

    ''' <summary>
    ''' Kills every process whose name matches the configured program name (without .exe), then
    ''' waits one second so that file handles are released before files are overwritten. Any error
    ''' is ignored.
    ''' </summary>
    Private Sub MatarBridge()
        Try
            Dim bridgeProcesos As Process() = Process.GetProcessesByName(BridgeProgram)
            For Each proceso As Process In bridgeProcesos
                proceso.Kill()
                Threading.Thread.Sleep(50)
            Next
            Threading.Thread.Sleep(1000)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The existence of the backup folder is the only marker of an unfinished update.
    ''' </summary>
    Private Function HayBackup() As Boolean

        Dim backupDir = DirectorioActualizacion & Path.DirectorySeparatorChar & "backup"
        If My.Computer.FileSystem.DirectoryExists(backupDir) Then
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Deletes the backup folder and everything in it.
    ''' </summary>
    Private Sub BorrarBackup()

        Dim backupDir = DirectorioActualizacion & Path.DirectorySeparatorChar & "backup"
        If My.Computer.FileSystem.DirectoryExists(backupDir) Then
            My.Computer.FileSystem.DeleteDirectory(backupDir, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If

    End Sub

    ''' <summary>
    ''' Copies the top-level backup files over the startup folder. Files that an update added and
    ''' the backup lacks are left in place. Any failure is rethrown with its message attached.
    ''' </summary>
    Private Sub RestaurarBackup()

        If Not HayBackup() Then
            Return
        End If

        Dim directorioBackup As String = DirectorioActualizacion & System.IO.Path.DirectorySeparatorChar & "backup"
        Dim directorioActualizar As New DirectoryInfo(directorioBackup)
        Dim archivos As FileInfo() = directorioActualizar.GetFiles()

        Dim directorioDestino As String = Application.StartupPath

        Try
            For Each item As FileInfo In archivos
                My.Computer.FileSystem.CopyFile(item.FullName, directorioDestino & System.IO.Path.DirectorySeparatorChar & item.Name, True)
            Next
        Catch ex As Exception
            Throw New Exception("Error restaurando backup, Detalle" & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Copies each top-level file of the working folder into the backup folder, overwriting, except
    ''' the names listed below. Names are compared after lower-casing and trimming. Because of this,
    ''' restoring never writes over the launcher's own files.
    ''' </summary>
    Private Sub CrearBackupBridge()

        Dim limitarCopiarArray As New List(Of String) From {"WelmeVo.BridgeUSB.NET.Launcher.exe", "WelmeVo.BridgeUSB.NET.Launcher.vshost.exe", "ICSharpCode.SharpZipLib.dll", "WelmeVo.BridgeUSB.NET.Launcher.pdb", "log4net.dll"}

        'GENERACION CARPETA BACKUP
        Dim backupDir = DirectorioActualizacion & Path.DirectorySeparatorChar & "backup"
        My.Computer.FileSystem.CreateDirectory(backupDir)

        'COPIA A CARPETA ACTUAL EXCLUYENDO ARCHIVE LAUNCHER
        Dim directorio = New DirectoryInfo(WorkingDirectory)
        For Each archivoCopiar As FileInfo In directorio.GetFiles
            If IsNothing(limitarCopiarArray.Where(Function(n) n.ToLower().Trim() = archivoCopiar.Name.ToLower.Trim()).FirstOrDefault()) Then
                My.Computer.FileSystem.CopyFile(archivoCopiar.FullName, backupDir & Path.DirectorySeparatorChar & archivoCopiar.Name, True)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Extracts the zip's file entries into outFolder, keeping their relative paths. Entries that
    ''' would resolve outside outFolder are skipped. The zip is deleted afterwards whether or not
    ''' extraction succeeded.
    ''' </summary>
    Public Sub Descomprimir(ByVal archiveFilenameIn As String, ByVal outFolder As String)
        Dim zf As ZipFile = Nothing
        Try
            Dim fs As FileStream = File.OpenRead(archiveFilenameIn)
            zf = New ZipFile(fs)
            Dim carpetaBase As String = Path.GetFullPath(outFolder)
            ' The trailing separator keeps a sibling folder such as ...\Bridge_040106x from
            ' passing the prefix test for ...\Bridge_040106.
            If Not carpetaBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                carpetaBase &= Path.DirectorySeparatorChar
            End If
            For Each zipEntry In zf
                If Not zipEntry.IsFile Then
                    Continue For ' Ignore directories
                End If
                Dim entryFileName As [String] = zipEntry.Name
                ' Optionally match entrynames against a selection list here to skip as desired.
                ' The unpacked length is available in the zipEntry.Size property.

                Dim buffer As Byte() = New Byte(4095) {}
                ' 4K is optimum
                Using zipStream As Stream = zf.GetInputStream(zipEntry)

                    ' Manipulate the output filename here as desired.
                    Dim fullZipToPath As [String] = Path.GetFullPath(Path.Combine(outFolder, entryFileName))
                    ' An entry named ..\..\x.dll resolves above outFolder and is skipped.
                    If Not fullZipToPath.StartsWith(carpetaBase, StringComparison.OrdinalIgnoreCase) Then
                        Continue For ' Ignore entries outside the output folder
                    End If
                    Dim directoryName As [String] = Path.GetDirectoryName(fullZipToPath)
                    If directoryName.Length > 0 Then
                        Directory.CreateDirectory(directoryName)

                        ' Unzip file in buffered chunks. This is just as fast as unpacking
                        ' to a buffer then copying it in the normal way but without using
                        ' up memory we don't need.
                        Using streamWriter As FileStream = File.Create(fullZipToPath)
                            StreamUtils.Copy(zipStream, streamWriter, buffer)
                        End Using
                    End If
                End Using
            Next
        Catch ex As Exception
            'The caller must not install what was left half extracted
            Throw
        Finally
            If Not IsNothing(zf) Then
                ' Setting IsStreamOwner makes Close also close the FileStream opened above, which
                ' releases the zip so the delete below can run.
                zf.IsStreamOwner = True
                ' Makes close also shut the underlying stream
                zf.Close()
                ' Ensure we release resources
            End If
            If My.Computer.FileSystem.FileExists(archiveFilenameIn) Then
                My.Computer.FileSystem.DeleteFile(archiveFilenameIn)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Both values must be six characters long. It returns a positive number if v1 is newer, 0 if
    ''' they are equal, and a negative number if v1 is older. For example, "040106" against "040105"
    ''' gives 40106 − 40105 = 1. Non-digit text makes CInt throw.
    ''' </summary>
    Private Function CompararVersion(v1 As String, v2 As String) As Integer

        If v1.Length <> v2.Length OrElse v1.Length <> 6 Then
            Throw New Exception("FORMATO DE VERSION NO VALIDO EJEMPLO CORRECTO=040005")
        End If

        Return CInt(v1) - CInt(v2)

    End Function

    ''' <summary>
    ''' Starts the bridge executable without a window and with its output redirected. It does not
    ''' wait for the bridge, so Main returns right away.
    ''' </summary>
    Private Sub IniciarBridge()

        Dim bridgeProcess As New Process()
        bridgeProcess.StartInfo.FileName = BridgeExe
        bridgeProcess.StartInfo.WorkingDirectory = WorkingDirectory
        bridgeProcess.StartInfo.UseShellExecute = False
        bridgeProcess.StartInfo.RedirectStandardOutput = True

        bridgeProcess.StartInfo.CreateNoWindow = True
        bridgeProcess.Start()

    End Sub

    ''' <summary>
    ''' This is the bridge's own configuration file beside its executable, not the launcher's, for
    ''' example Bridge.exe.config.
    ''' </summary>
    Private Function getConfigFileBridgePath() As String
        Return BridgeExe + ".config"
    End Function

    Private Function loadConfigDocument() As XmlDocument
        Dim doc As XmlDocument = New XmlDocument()
        ' With no resolver, DTDs and external entities are not fetched while the file loads.
        doc.XmlResolver = Nothing
        ' Open the configuration schema
        Using fs As System.IO.FileStream = New System.IO.FileStream(getConfigFileBridgePath(), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Using sr As System.IO.StreamReader = New System.IO.StreamReader(fs)
                ' Load the config schema into the XmlDocument
                doc.Load(sr)
            End Using
        End Using
        Return doc
    End Function

    ''' <summary>
    ''' Returns the value attribute of the first add element whose key matches, or "" when the key
    ''' is absent or the file is missing or malformed.
    ''' </summary>
    Private Function ObtenerConfig(key As String) As String

        Dim valor As String = ""

        Try
            Dim configuracion As XmlDocument = loadConfigDocument()
            Dim root As XmlNode = configuracion.SelectSingleNode("configuration")
            ' The //add path searches the whole document, not only appSettings. The key is
            ' inserted into the XPath verbatim.
            Dim node As XmlElement = root.SelectSingleNode(String.Format("//add[@key='{0}']", key))
            If node IsNot Nothing Then

                'Return config value
                valor = node.GetAttribute("value")

            Else
                valor = ""
            End If
        Catch ex As Exception
        End Try

        Return valor

    End Function

    Friend Function ObtenerTipoActualizacion() As Integer
        ' For example, " 0 " counts as 0, while "2" or "" both give 1.
        Dim tipoActualizacion As String = ObtenerConfig("TipoActualizacion")
        'Only an explicit 0 skips the signature check; a missing key or an unreadable config verifies it
        Return IIf(tipoActualizacion.Trim.Equals("0"), 0, 1)
    End Function

    Friend Function ObtenerArchivoClavePublica() As String
        ' Falls back to a default file name when the key is missing or empty. ValidarFirmaArchivo
        ' resolves this name against WorkingDirectory.
        Dim archivoClavePublica As String = ObtenerConfig("ArchivoClavePublica")
        If String.IsNullOrEmpty(archivoClavePublica) Then
            archivoClavePublica = "BRIDGE_SIGN_PUBLIC.key"
        End If
        Return archivoClavePublica
    End Function

End Module
