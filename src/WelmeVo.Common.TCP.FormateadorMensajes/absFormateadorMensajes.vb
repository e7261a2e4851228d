''' <summary>
''' Derived classes keep the unfinished fragment and the count of consecutive partial receives in
''' these fields between calls, so an instance holds the receive state of one incoming stream.
''' </summary>
Public MustInherit Class absFormateadorMensajes

    'Parsing de formato
    Public MustOverride Function ParsingDatosAEnviar(ByVal strDatos As String) As String
    'Unparsing del formato
    Public MustOverride Function UnParsingDatosRecibidos(ByVal strDatos As String) As List(Of String)

    'determina la cantidad maxima de partes en que puede estar partido un mensaje. Ej: 
    'si un mensaje llega partido arbitrariamente en dos partes, y se recibe la primera y falta completar la ultima
    'entonces cuando llegue al tcp la ultima se completara la primera parte, y a su vez esas dos partes solo 
    'contituiran una de las tres partes.
    Protected Const CANTIDAD_MAXIMA_PARTES_MENSAJE As Integer = 3

    'es util guardarse el resto de mensaje que no pudo ser parseado, porque dio error de validacion.
    'Cuando se recibe el mensaje partido arbitrariamente, se continua el parseo a partir del
    'resto del mensaje acumulado, junto con el mensaje nuevo recibido
    Protected _RestoDeMensajePartido As String

    'la cantidad de mensajes que tiene acumulado porque estan partidos, para asegurar que no llegaron mas de la cant x de partes
    Protected _CantPartesAcumuladasHastaAhora As Integer
End Class
