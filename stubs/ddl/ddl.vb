' STAND-IN for ddl.exe, the terminal software loader that BridgeUSBImp.DescargarActualizacionAlPos
' starts as: ddl.exe -pN -b115200 FILE *UNZIP=NAME
' It reads FILE and reports what it would load on port COMN (size, checksum, name in the
' terminal), then exits 0; a missing file or a missing argument exits non-zero.
Imports System.IO

Module Programa
    Function Main(ByVal args() As String) As Integer
        Dim Puerto As String = "", Baudios As String = "", Archivo As String = "", Nombre As String = ""
        For Each a As String In args
            If a.StartsWith("-p") Then
                Puerto = a.Substring(2)
            ElseIf a.StartsWith("-b") Then
                Baudios = a.Substring(2)
            ElseIf a.StartsWith("*UNZIP=") Then
                Nombre = a.Substring(7)
            Else
                Archivo = a
            End If
        Next
        If Puerto = "" OrElse Archivo = "" Then
            Console.Error.WriteLine("usage: ddl -pN -bBAUD FILE [*UNZIP=NAME]")
            Return 2
        End If
        If Not File.Exists(Archivo) Then
            Console.Error.WriteLine("ddl: file not found: " & Archivo)
            Return 1
        End If
        Dim Datos() As Byte = File.ReadAllBytes(Archivo)
        Dim Suma As Long = 0
        For Each b As Byte In Datos
            Suma = (Suma + b) And &HFFFFFFFFL
        Next
        Console.WriteLine("ddl stand-in: would load " & Archivo & " (" & Datos.Length & " bytes, sum " & Suma.ToString("X8") & ") as " & Nombre & " on COM" & Puerto & " at " & Baudios & " baud")
        Return 0
    End Function
End Module
