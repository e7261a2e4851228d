' Stand-in for the Windows Script Host's "WScript.Shell" COM class, which Mono can't create:
' CreateObject("WScript.Shell") finds this class by its ProgId. Only Popup, which the bridge
' calls to warn that the update server can't be reached: a message window that closes itself
' after SecondsToWait seconds (0: waits), returning 1 when OK is pressed and -1 when it timed out.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace WScript

    <ProgId("WScript.Shell")>
    Public Class Shell

        Public Function Popup(ByVal Text As String, Optional ByVal SecondsToWait As Integer = 0, Optional ByVal Title As String = "Windows Script Host", Optional ByVal Type As Integer = 0) As Integer
            Using Ventana As New Form, Mensaje As New Label, Aceptar As New Button, Reloj As New Timer
                Ventana.Text = Title
                Ventana.FormBorderStyle = FormBorderStyle.FixedDialog
                Ventana.StartPosition = FormStartPosition.CenterScreen
                Ventana.TopMost = True
                Ventana.ClientSize = New Size(440, 150)
                Mensaje.SetBounds(12, 12, 416, 90)
                Mensaje.Text = Text
                Aceptar.SetBounds(176, 110, 88, 28)
                Aceptar.Text = "OK"
                Aceptar.DialogResult = DialogResult.OK
                Ventana.Controls.AddRange(New Control() {Mensaje, Aceptar})
                Ventana.AcceptButton = Aceptar
                If SecondsToWait > 0 Then
                    Reloj.Interval = SecondsToWait * 1000
                    AddHandler Reloj.Tick, Sub() Ventana.Close()
                    Reloj.Start()
                End If
                Return If(Ventana.ShowDialog() = DialogResult.OK, 1, -1)
            End Using
        End Function

    End Class

End Namespace
