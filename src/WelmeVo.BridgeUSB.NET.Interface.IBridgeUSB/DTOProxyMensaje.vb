' Holds message text together with EmpCod, TermCod, a Timeout value and an EsException flag, and
' converts it to and from XML text with XmlSerializer. DTOToXml writes the object through a
' StringWriter. DTOFromXml reads text through an XmlReader with DTDs prohibited and assigns the
' result to the ByRef argument. Both use the default namespace "DTOProxyMensaje", so only XML in
' that namespace maps back onto the properties.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

<Serializable()> _
Public Class DTOProxyMensaje
	Public Property EmpCod As String
	Public Property TermCod As String
	Public Property Mensaje As String
	Public Property Timeout As Integer
	Public Property EsException As Boolean

	''' <summary>
	''' Throws if objDTO is Nothing, since GetType is called on it. The returned string is the
	''' complete XML document, declaration included.
	''' </summary>
	Public Shared Function DTOToXml(ByVal objDTO As DTOProxyMensaje) As String
		Dim xmlSerializer As XmlSerializer
		Dim strWriter As StringWriter

		'------------------------------------------------------------
		' Creamos el serializador
		'------------------------------------------------------------
		xmlSerializer = New XmlSerializer(objDTO.GetType, "DTOProxyMensaje")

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
		Return DTOToXml
	End Function

	''' <summary>
	''' objDTO must already reference an instance, because its type drives the serializer. The
	''' existing contents are thrown away and the variable receives a new object.
	''' </summary>
	Public Shared Sub DTOFromXml(ByVal Xml As String, ByRef objDTO As DTOProxyMensaje)
		'------------------------------------------------------------
		' Creamos el deserializador
		'------------------------------------------------------------
		Dim xmlSerializer As New XmlSerializer(objDTO.GetType, "DTOProxyMensaje")

		'------------------------------------------------------------
		' FLUJOS DE ENTRADA Y SALIDA
		'------------------------------------------------------------
		Dim read As New StringReader(Xml)
		' These settings make parsing reject DOCTYPE declarations and stop external entity
		' lookups, so only plain XML is accepted.
		Dim settings As New XmlReaderSettings
		settings.DtdProcessing = DtdProcessing.Prohibit
		settings.XmlResolver = Nothing
		Dim lector As XmlReader = XmlReader.Create(read, settings)

		'------------------------------------------------------------
		' Deserializamos sobre el flujo (Retorna el objeto relleno)
		'------------------------------------------------------------
		objDTO = CType(xmlSerializer.Deserialize(lector), DTOProxyMensaje)

		'------------------------------------------------------------
		' Limpiamos los flujos
		'------------------------------------------------------------
		lector.Close()
		' Both readers are closed only after Deserialize returns normally.
		read.Close()
	End Sub
End Class
