Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the icons in My Project/Resources.resx.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("WelmeVo.BridgeUSB.NET.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property IconoBridgeOK() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("IconoBridgeOK", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property IconoBridgeWRN() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("IconoBridgeWRN", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property IconoBridgePRN() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("IconoBridgePRN", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property IconoBridgeERR() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("IconoBridgeERR", resourceCulture), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
