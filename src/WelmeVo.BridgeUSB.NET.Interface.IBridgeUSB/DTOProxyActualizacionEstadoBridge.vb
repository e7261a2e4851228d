' Converts a bridge status update, a list of DTOProxyPOS entries, to and from XML text with
' XmlSerializer. DTOToXml serializes the object into a StringWriter and returns the text.
' DTOFromXml reads such text through a restricted XmlReader and replaces the caller's variable
' through ByRef. Both build the serializer from objDTO.GetType with the default namespace
' "DTOProxyActualizacionEstadoBridge", so text from DTOToXml can be read back by DTOFromXml.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

<Serializable()> _
Public Class DTOProxyActualizacionEstadoBridge

	Public Sub New()
		' Starting with an empty list lets callers add POS entries right after construction
		' without checking for Nothing.
		_ListaPOS = New List(Of DTOProxyPOS)
	End Sub

	Public Property ListaPOS As List(Of DTOProxyPOS)

	''' <summary>
	''' objDTO must not be Nothing, because its runtime type is read with GetType before anything is
	''' written.
	''' </summary>
	Public Shared Function DTOToXml(ByVal objDTO As DTOProxyActualizacionEstadoBridge) As String
		Dim xmlSerializer As XmlSerializer
		Dim strWriter As StringWriter

		'------------------------------------------------------------
		' Creamos el serializador
		'------------------------------------------------------------
		xmlSerializer = New XmlSerializer(objDTO.GetType, "DTOProxyActualizacionEstadoBridge")

		'------------------------------------------------------------
		' Asignamos el flujo donde se vuelca
		'------------------------------------------------------------
		strWriter = New StringWriter

		'------------------------------------------------------------
		' Serializamos sobre el flujo (Genera el XML)
		'------------------------------------------------------------
		xmlSerializer.Serialize(strWriter, objDTO)

		'------------------------------------------------------------
		' LeerXML de la propiedad
		'------------------------------------------------------------
		DTOToXml = strWriter.ToString

		'------------------------------------------------------------
		' Limpiamos los flujos
		'------------------------------------------------------------
		strWriter.Close()
		' The function name already holds the XML string, so this returns that same text.
		Return DTOToXml
	End Function

	''' <summary>
	''' The incoming objDTO must be a non-Nothing instance, because only its type is read to build
	''' the serializer. Its data is then discarded and the variable is replaced with a new
	''' deserialized object.
	''' </summary>
	Public Shared Sub DTOFromXml(ByVal Xml As String, ByRef objDTO As DTOProxyActualizacionEstadoBridge)
		'------------------------------------------------------------
		' Creamos el deserializador
		'------------------------------------------------------------
		Dim xmlSerializer As New XmlSerializer(objDTO.GetType, "DTOProxyActualizacionEstadoBridge")

		'------------------------------------------------------------
		' FLUJOS DE ENTRADA Y SALIDA
		'------------------------------------------------------------
		Dim read As New StringReader(Xml)
		Dim settings As New XmlReaderSettings
		' With Prohibit, the reader throws on any DOCTYPE instead of processing it.
		settings.DtdProcessing = DtdProcessing.Prohibit
		' With no resolver, the reader cannot fetch external resources while parsing.
		settings.XmlResolver = Nothing
		Dim lector As XmlReader = XmlReader.Create(read, settings)

		'------------------------------------------------------------
		' Deserializamos sobre el flujo (Retorna el objeto relleno)
		'------------------------------------------------------------
		objDTO = CType(xmlSerializer.Deserialize(lector), DTOProxyActualizacionEstadoBridge)

		'------------------------------------------------------------
		' Limpiamos los flujos
		'------------------------------------------------------------
		lector.Close()
		' The XmlReader is closed first and then the StringReader it was created over.
		read.Close()
	End Sub
End Class
