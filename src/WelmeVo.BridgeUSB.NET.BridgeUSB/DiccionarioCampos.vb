''' <summary>
''' Holds the field names used as keys in POS messages, grouped into regions by message kind. The
''' message classes pass these names to AgregarCampo when building outgoing text, and
''' HelperMensajeria.ObtenerCamposMensaje returns dictionaries keyed by the names found in replies.
''' ObtenerValorCampo looks keys up exactly, so a constant must match the name on the wire character
''' for character. Several constants in different groups share the same text, such as NROSERIE,
''' CODRESP, IPENUSO and MSG. Changing one group's value therefore leaves the others untouched, even
''' where they name the same field. All members are Friend, so they are visible only inside this
''' assembly.
''' </summary>
Public Class DiccionarioCampos

#Region "CAMPOS EN MENSAJES TRANSACT"

    Friend Const TRANSACT_CAMPO_NROSERIE As String = "NROSERIE"
    Friend Const TRANSACT_CAMPO_APPVER As String = "APPVER"
    Friend Const TRANSACT_CAMPO_EMPCOD As String = "EMPCOD"
    Friend Const TRANSACT_CAMPO_TERMCOD As String = "TERMCOD"
    Friend Const TRANSACT_CAMPO_MODELO As String = "MODELO"
    Friend Const TRANSACT_CAMPO_SISOP As String = "SISOP"

#End Region

#Region "CAMPOS EN MENSAJES ETHERNET A POS"

    Friend Const ETHERNET_NOMBRE_CAMPO_NROSERIE As String = "NROSERIE"
    Friend Const ETHERNET_NOMBRE_CAMPO_APPVER As String = "APPVER"
    Friend Const ETHERNET_NOMBRE_CAMPO_DIRECCION As String = "DIRECCION"
    Friend Const ETHERNET_NOMBRE_CAMPO_PUERTO As String = "PUERTO"
    Friend Const ETHERNET_NOMBRE_CAMPO_DIRECCION2 As String = "DIRECCION2"
    Friend Const ETHERNET_NOMBRE_CAMPO_PUERTO2 As String = "PUERTO2"
    Friend Const ETHERNET_NOMBRE_CAMPO_TIMEOUT As String = "TIMEOUT"
    Friend Const ETHERNET_NOMBRE_CAMPO_TIMEOUTCNX As String = "TIMEOUTCNX"
    Friend Const ETHERNET_NOMBRE_CAMPO_IPENUSO As String = "IPENUSO"
    Friend Const ETHERNET_NOMBRE_CAMPO_MSG As String = "MSG"

#End Region

#Region "RESULTADO DE COMANDO REENVIOETH"

    Friend Const RESULTADO_REENVIOETH_CAMPO_CODRESP As String = "CODRESP"
    Friend Const RESULTADO_REENVIOETH_CAMPO_MSGRESP As String = "MSGRESP"
    Friend Const RESULTADO_REENVIOETH_CAMPO_IPENUSO As String = "IPENUSO"
    Friend Const RESULTADO_REENVIOETH_CAMPO_MSG As String = "MSG"

#End Region

#Region "CAMPOS EN MENSAJES DE IMPRIMIR A POS"

    Friend Const IMPRIMIR_NOMBRE_CAMPO_NROSERIE As String = "NROSERIE"
    Friend Const IMPRIMIR_NOMBRE_CAMPO_APPVER As String = "APPVER"
    Friend Const IMPRIMIR_NOMBRE_CAMPO_TIPOIMPRESORA As String = "TIPOIMPRESORA"
    Friend Const IMPRIMIR_NOMBRE_CAMPO_NOMIMPRESORA As String = "NOMIMPRESORA"
    Friend Const IMPRIMIR_NOMBRE_CAMPO_COPIAS As String = "COPIAS"
    Friend Const IMPRIMIR_NOMBRE_CAMPO_DISVOUCHER As String = "DISVOUCHER"

#End Region

#Region "RESULTADO DE COMANDO PRNIMP"

    Friend Const RESULTADO_IMPRIMIR_CAMPO_CODRESP As String = "CODRESP"
    Friend Const RESULTADO_IMPRIMIR_CAMPO_MSGRESP As String = "MSGRESP"

#End Region

#Region "PING DEL POS"

    Friend Const PING_NROSERIE As String = "NROSERIE"
    Friend Const PING_RESPUESTA As String = "CODRESP"
#End Region

#Region "VERSION BRIDGE EN EL WAK"

    Friend Const VERSION_BRIDGE As String = "BRIDGEVERSION"

#End Region

End Class
