' Stand-in for Windows' InstallUtil.exe (not part of the product). Mono's installutil.exe runs an
' assembly's installers (Install then Commit, or Uninstall with /uninstall) but hands them no
' InstallContext and takes no /name=value parameters, which InstalacionPersonalizada.Commit reads
' (AssemblyPath, PuertoBridge, PuertoImpresion, ActualizarManual, InstalarInactivo,
' InstalaDriverVerifone). This runs each [RunInstaller(True)] installer of PROGRAM the way Windows'
' tool does, with those parameters and AssemblyPath in its Context.
'   mono InstallUtil.exe [/u] [/Name=Value ...] PROGRAM.exe
Imports System.Collections
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports System.Reflection

Module InstallUtil

    Function Main(ByVal args As String()) As Integer
        Dim Desinstalar As Boolean = False
        Dim Programa As String = Nothing
        Dim Contexto As New InstallContext()
        For Each Arg As String In args
            If Arg = "/u" OrElse Arg = "/uninstall" Then
                Desinstalar = True
            ElseIf Arg.StartsWith("/") AndAlso Arg.Contains("=") Then
                Contexto.Parameters(Arg.Substring(1, Arg.IndexOf("="c) - 1)) = Arg.Substring(Arg.IndexOf("="c) + 1)
            Else
                Programa = Path.GetFullPath(Arg)
            End If
        Next
        If Programa Is Nothing Then
            Console.WriteLine("Uso: InstallUtil [/u] [/Nombre=Valor ...] PROGRAMA.exe")
            Return 1
        End If
        Contexto.Parameters("AssemblyPath") = Programa

        Dim Errores As Integer = 0
        For Each Tipo As Type In Assembly.LoadFrom(Programa).GetTypes()
            Dim Marca = CType(Attribute.GetCustomAttribute(Tipo, GetType(RunInstallerAttribute)), RunInstallerAttribute)
            If Not GetType(Installer).IsAssignableFrom(Tipo) OrElse Marca Is Nothing OrElse Not Marca.RunInstaller Then Continue For
            Dim Instalador As Installer = CType(Activator.CreateInstance(Tipo), Installer)
            Instalador.Context = Contexto
            Dim Estado As New Hashtable
            Try
                If Desinstalar Then
                    Instalador.Uninstall(Estado)
                    Console.WriteLine(Tipo.FullName & ": Uninstall OK")
                Else
                    Instalador.Install(Estado)
                    Instalador.Commit(Estado)
                    Console.WriteLine(Tipo.FullName & ": Install y Commit OK")
                End If
            Catch ex As Exception
                Console.WriteLine(Tipo.FullName & ": ERROR " & ex.GetBaseException().Message)
                Errores += 1
            End Try
        Next
        Return If(Errores = 0, 0, 1)
    End Function

End Module
