' Stand-in for the Windows Firewall COM library (NetFwTypeLib, "HNetCfg.FwMgr" and
' "HNetCfg.FWOpenPort"), which Mono can't create: only the members the installer step calls.
' A port added to GloballyOpenPorts is kept as a line "port;protocol;name;scope;enabled" in the
' file that the environment variable NETFW_PUERTOS_ABIERTOS names (by default
' netfw-puertos-abiertos.txt in the temporary folder); adding a port and protocol again replaces
' its line, as the firewall does.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace NetFwTypeLib

    Public Enum NET_FW_IP_PROTOCOL_
        NET_FW_IP_PROTOCOL_TCP = 6
        NET_FW_IP_PROTOCOL_UDP = 17
        NET_FW_IP_PROTOCOL_ANY = 256
    End Enum

    Public Enum NET_FW_SCOPE_
        NET_FW_SCOPE_ALL = 0
        NET_FW_SCOPE_LOCAL_SUBNET = 1
        NET_FW_SCOPE_CUSTOM = 2
    End Enum

    Public Interface INetFwOpenPort
        Property Name As String
        Property Port As Integer
        Property Protocol As NET_FW_IP_PROTOCOL_
        Property Scope As NET_FW_SCOPE_
        Property Enabled As Boolean
    End Interface

    Public Interface INetFwOpenPorts
        Sub Add(ByVal Port As INetFwOpenPort)
    End Interface

    Public Interface INetFwProfile
        ReadOnly Property GloballyOpenPorts As INetFwOpenPorts
    End Interface

    Public Interface INetFwPolicy
        ReadOnly Property CurrentProfile As INetFwProfile
    End Interface

    Public Interface INetFwMgr
        ReadOnly Property LocalPolicy As INetFwPolicy
    End Interface

    <ProgId("HNetCfg.FWOpenPort")>
    Public Class NetFwOpenPort
        Implements INetFwOpenPort
        Public Property Name As String Implements INetFwOpenPort.Name
        Public Property Port As Integer Implements INetFwOpenPort.Port
        Public Property Protocol As NET_FW_IP_PROTOCOL_ = NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_TCP Implements INetFwOpenPort.Protocol
        Public Property Scope As NET_FW_SCOPE_ Implements INetFwOpenPort.Scope
        Public Property Enabled As Boolean = True Implements INetFwOpenPort.Enabled
    End Class

    <ProgId("HNetCfg.FwMgr")>
    Public Class NetFwMgr
        Implements INetFwMgr, INetFwPolicy, INetFwProfile, INetFwOpenPorts

        Public Shared ReadOnly Property ArchivoPuertos As String
            Get
                Dim Ruta As String = Environment.GetEnvironmentVariable("NETFW_PUERTOS_ABIERTOS")
                If String.IsNullOrEmpty(Ruta) Then
                    Ruta = Path.Combine(Path.GetTempPath(), "netfw-puertos-abiertos.txt")
                End If
                Return Ruta
            End Get
        End Property

        ''' <summary>
        ''' LocalPolicy, CurrentProfile and GloballyOpenPorts all hand back this same object,
        ''' whereas the Windows firewall returns separate policy, profile and open-ports collection
        ''' objects, so here an Add reached through any path writes the same file.
        ''' </summary>
        Public ReadOnly Property LocalPolicy As INetFwPolicy Implements INetFwMgr.LocalPolicy
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property CurrentProfile As INetFwProfile Implements INetFwPolicy.CurrentProfile
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property GloballyOpenPorts As INetFwOpenPorts Implements INetFwProfile.GloballyOpenPorts
            Get
                Return Me
            End Get
        End Property

        Public Sub Add(ByVal Port As INetFwOpenPort) Implements INetFwOpenPorts.Add
            Dim Clave As String = Port.Port & ";" & CInt(Port.Protocol) & ";"
            Dim Lineas As New List(Of String)
            If File.Exists(ArchivoPuertos) Then
                Lineas.AddRange(File.ReadAllLines(ArchivoPuertos).Where(Function(l) Not l.StartsWith(Clave)))
            End If
            Lineas.Add(Clave & Port.Name & ";" & CInt(Port.Scope) & ";" & Port.Enabled)
            File.WriteAllLines(ArchivoPuertos, Lineas)
        End Sub

    End Class

End Namespace
