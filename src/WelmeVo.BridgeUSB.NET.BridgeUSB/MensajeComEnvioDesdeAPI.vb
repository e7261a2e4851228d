''' <summary>
''' Passes text received from the API to the POS unchanged, with no header, fields or length trailer
''' added.
''' </summary>
Public Class MensajeComEnvioDesdeAPI
    Inherits absMensajeComEnvioAlPOS

    Private _strMensaje As String

    Public Sub New(ByVal strEnvioDesdeAPI As String)
        _strMensaje = strEnvioDesdeAPI
    End Sub

    Public Overrides Function ObtenerMensajePOS() As String

        Return _strMensaje

    End Function

End Class
