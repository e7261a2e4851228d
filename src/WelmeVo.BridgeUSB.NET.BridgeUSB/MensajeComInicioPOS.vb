''' <summary>
''' Builds the WAKRQC message carrying one BRIDGEVERSION field with the given version; the base
''' class then adds the INICMD header and length trailer.
''' </summary>
Public Class MensajeComInicioPOS
    Inherits absMensajeComEnvioAlPOS

    Private _Version As String

    Public Sub New(ByVal Version As String)
        _Version = Version
    End Sub

    Public Overrides Function ObtenerMensajePOS() As String

        Dim strMensaje As String = ""

        strMensaje &= COMANDO_INICIOPOS

        strMensaje = AgregarCampo(strMensaje, DiccionarioCampos.VERSION_BRIDGE, _Version)


        strMensaje = AgregarCabeceraYCRCMensajePOS(strMensaje)

        Return strMensaje

    End Function
End Class
