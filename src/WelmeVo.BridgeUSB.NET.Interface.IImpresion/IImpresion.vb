''' <summary>
''' Printing contract shared by the bridge and point-of-sale software, as IBridgeUSB is for the
''' terminals.
''' </summary>
Public Interface IImpresion

    Property PuertoImpresion As Integer
    Property ImpresoraPorDefecto As String
    Property TipoImpresoraPorDefecto As Integer
    Property CantidadCopiasPorDefecto As Integer
    Property MargenIzquierdo As Integer
    Property ComandoDeCorte As String
    Property SaltoDeLinea As Boolean

    Event evtImprimiendo(NomImpresora As String)

    Sub Imprimir(ByVal TipoImpresora As Integer, NomImpresora As String, Copias As Integer, DisVoucher As String)

End Interface
