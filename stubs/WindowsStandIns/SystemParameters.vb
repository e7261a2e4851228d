' Stand-in for System.Windows.SystemParameters of WPF's PresentationFramework, which Mono lacks:
' only WorkArea, which the bridge reads to place its notice window. It gives the primary
' screen's working area as a System.Windows.Rect (WindowsBase, which Mono has).
Namespace System.Windows

    Public NotInheritable Class SystemParameters

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property WorkArea As Rect
            Get
                Dim Area As Drawing.Rectangle = Forms.Screen.PrimaryScreen.WorkingArea
                Return New Rect(Area.X, Area.Y, Area.Width, Area.Height)
            End Get
        End Property

    End Class

End Namespace
