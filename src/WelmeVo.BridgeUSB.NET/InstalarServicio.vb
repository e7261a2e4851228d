' Registers and removes Windows services by calling the Win32 service control manager through
' P/Invoke. InstallService and UnInstallService each open the manager on the local machine, then
' create or open the service, act on it, and close the service handle before the manager handle.
' Neither method keeps state between calls. Each returns a Boolean and puts a Spanish error text
' in the ByRef svcError argument, which is left unchanged on success.
Imports System.Runtime.InteropServices

Public Class InstalarServicio

    ''' <summary>
    ''' Both callers pass Nothing for the machine and database names, which selects the local
    ''' machine and its active services database; a zero handle means the call failed.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="OpenSCManager")> _
    Public Shared Function OpenSCManager(ByVal lpMachineName As String, _
                                         ByVal lpSCDB As String, _
                                         ByVal scParameter As Int32) As IntPtr
    End Function

    <DllImport("advapi32.dll", EntryPoint:="CreateService")> _
    Public Shared Function CreateService(ByVal SC_HANDLE As IntPtr, _
                                         ByVal lpSvcName As String, _
                                         ByVal lpDisplayName As String, _
                                         ByVal dwDesiredAccess As Int32, _
                                         ByVal dwServiceType As Int32, _
                                         ByVal dwStartType As Int32, _
                                         ByVal dwErrorControl As Int32, _
                                         ByVal lpPathName As String, _
                                         ByVal lpLoadOrderGroup As String, _
                                         ByVal lpdwTagId As Int32, _
                                         ByVal lpDependencies As String, _
                                         ByVal lpServiceStartName As String, _
                                         ByVal lpPassword As String) As IntPtr
    End Function

    <DllImport("advapi32.dll", EntryPoint:="CloseServiceHandle")> _
    Public Shared Sub CloseServiceHandle(ByVal SCHANDLE As IntPtr)
    End Sub

    <DllImport("advapi32.dll", EntryPoint:="StartService")> _
    Public Shared Function StartService(ByVal SVHANDLE As IntPtr, _
                                        ByVal dwNumServiceArgs As Integer, _
                                        ByVal lpServiceArgVectors As String) As Integer
    End Function

    ''' <summary>
    ''' Despite its name, the third argument is the access mask requested on the service;
    ''' UnInstallService passes the DELETE right here.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="OpenService")> _
    Public Shared Function OpenService(ByVal SCHANDLE As IntPtr, _
                                       ByVal lpSvcName As String, _
                                       ByVal dwNumServiceArgs As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Returns nonzero on success and zero on failure, which is the only check UnInstallService
    ''' makes.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="DeleteService")> _
    Public Shared Function DeleteService(ByVal SVHANDLE As IntPtr) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetLastError", SetLastError:=True)> _
    Public Shared Function GetLastError(ByVal SVHANDLE As IntPtr) As Integer
    End Function

    '-------------------------------------------------------------------------------------------------------------------------
    Public Function InstallService(ByVal svcPath As String, ByVal svcName As String, ByVal svcDispName As String, ByRef svcError As String) As Boolean
        ' Local copies of Win32 constants; only the create right, own-process type, normal error
        ' control, the combined all-access mask and auto start reach the API calls.
        Dim SC_MANAGER_CREATE_SERVICE As Integer = 2
        Dim SERVICE_WIN32_OWN_PROCESS As Integer = 16
        Dim SERVICE_ERROR_NORMAL As Integer = 1
        Dim STANDARD_RIGHTS_REQUIRED As Integer = 983040
        Dim SERVICE_QUERY_CONFIG As Integer = 1
        Dim SERVICE_CHANGE_CONFIG As Integer = 2
        Dim SERVICE_QUERY_STATUS As Integer = 4
        Dim SERVICE_ENUMERATE_DEPENDENTS As Integer = 8
        Dim SERVICE_START As Integer = 16
        Dim SERVICE_STOP As Integer = 32
        Dim SERVICE_PAUSE_CONTINUE As Integer = 64
        Dim SERVICE_INTERROGATE As Integer = 128
        Dim SERVICE_USER_DEFINED_CONTROL As Integer = 256
        ' Worked value: 983040 (0xF0000) ORed with the nine rights 1+2+4+8+16+32+64+128+256 = 511
        ' (0x1FF) gives 983551 (0xF01FF).
        Dim SERVICE_ALL_ACCESS As Integer = STANDARD_RIGHTS_REQUIRED Or SERVICE_QUERY_CONFIG Or SERVICE_CHANGE_CONFIG Or SERVICE_QUERY_STATUS Or SERVICE_ENUMERATE_DEPENDENTS Or SERVICE_START Or SERVICE_STOP Or SERVICE_PAUSE_CONTINUE Or SERVICE_INTERROGATE Or SERVICE_USER_DEFINED_CONTROL
        Dim SERVICE_AUTO_START As Integer = 2

        Try
            ' Only the create-service right is asked of the manager, which is enough for
            ' CreateService below.
            Dim hSCManager As IntPtr = OpenSCManager(Nothing, Nothing, SC_MANAGER_CREATE_SERVICE)
            ' Comparing through ToInt64 tests for a null handle the same way in 32-bit and 64-bit
            ' processes.
            If hSCManager.ToInt64() <> 0 Then
                ' svcPath becomes the service's command line; with no load group, dependencies or
                ' account given, the service starts automatically at boot in its own process under
                ' LocalSystem.
                Dim hService As IntPtr = CreateService(hSCManager, svcName, svcDispName, SERVICE_ALL_ACCESS, SERVICE_WIN32_OWN_PROCESS, SERVICE_AUTO_START, SERVICE_ERROR_NORMAL, svcPath, Nothing, 0, Nothing, Nothing, Nothing)
                ' A zero handle means creation failed, for example because a service with that
                ' name already exists.
                If hService.ToInt64() = 0 Then
                    ' The manager handle is closed before every failure return so it is not
                    ' leaked.
                    CloseServiceHandle(hSCManager)
                    svcError = "Error al Crear Servicio"
                    Return False
                End If
                ' The new handle is only needed to confirm creation; closing it leaves the service
                ' registered.
                CloseServiceHandle(hService)
                CloseServiceHandle(hSCManager)
                Return True
            End If
            svcError = "Error al Abrir Manager Service"
            Return False
        Catch ex As Exception
            ' GetBaseException reports the innermost cause, such as a marshaling or DLL load error
            ' raised by the P/Invoke calls.
            svcError = "Error al Instalar Servicio - " & ex.GetBaseException().Message
            Return False
        End Try
    End Function

    '-------------------------------------------------------------------------------------------------------------------------
    Public Function UnInstallService(ByVal svcName As String, ByRef svcError As String) As Boolean
        Dim GENERIC_WRITE As Integer = 1073741824
        Dim DELETE As Integer = 65536

        Try
            ' Opened for write access rather than the create right used by InstallService.
            Dim hSCManager As IntPtr = OpenSCManager(Nothing, Nothing, GENERIC_WRITE)
            If hSCManager.ToInt64() <> 0 Then
                ' The DELETE right (65536, 0x10000) is the only access requested on the service,
                ' and it is all DeleteService needs.
                Dim hService As IntPtr = OpenService(hSCManager, svcName, DELETE)
                If hService.ToInt64() <> 0 Then
                    Dim resultado As Integer = DeleteService(hService)
                    ' The service handle is closed whatever DeleteService returned, so the
                    ' branches below only have to close the manager.
                    CloseServiceHandle(hService)
                    If resultado <> 0 Then
                        CloseServiceHandle(hSCManager)
                        Return True
                    End If
                    CloseServiceHandle(hSCManager)
                    svcError = "Error al Borrar Servicio"
                    Return False
                End If
                CloseServiceHandle(hSCManager)
                svcError = "Error al Abrir Servicio"
                Return False
            End If
            svcError = "Error al Abrir Manager Service"
            Return False
        Catch ex As Exception
            svcError = "Error al DesInstalar Servicio - " & ex.GetBaseException().Message
            Return False
        End Try
    End Function

End Class
