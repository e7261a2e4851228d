Imports System.Security.Cryptography
Imports System.Configuration
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Xml

''' <summary>
''' Every setting is a string in the appSettings section of the configuration file. Writers go
''' through ConfigurationManager, while readers parse the file text again on every call, so a value
''' saved by GuardarParametro is seen by the next read without refreshing any cached section.
''' </summary>
Public Class Configuracion

    ''' <summary>
    ''' Retorna el path completo del archivo de configuracion
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function getConfigFilePath() As String
        ' Reads always use the entry assembly's file, so Bridge.exe gives Bridge.exe.config, even
        ' when a writer was given another RutaEjecutable. When there is no entry assembly,
        ' GetEntryAssembly returns Nothing and the read ends in ObtenerConfig's empty result.
        Return Assembly.GetEntryAssembly.Location & ".config"
    End Function

    ''' <summary>
    ''' Obtener un archivo XML con la configuracion
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function loadConfigDocument() As XmlDocument
        ' get the config file
        Dim doc As XmlDocument = New XmlDocument()
        ' With no resolver, no external DTD or entity referenced by the file is fetched while
        ' loading.
        doc.XmlResolver = Nothing
        ' FileShare.Read admits other readers, but the open fails while another handle holds the
        ' file for writing. ObtenerConfig then returns an empty string.
        Using fsReadXml As System.IO.FileStream = New System.IO.FileStream(getConfigFilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            Using srReadFile As System.IO.StreamReader = New System.IO.StreamReader(fsReadXml)
                doc.Load(srReadFile)
            End Using
        End Using
        Return doc
    End Function

    ''' <summary>
    ''' Obtiene el valor de una clave de appSettings del archivo de configuracion
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ObtenerConfig(ByVal key As String) As String
        ' Starting empty makes every failure return "" instead of throwing. Failures include a
        ' missing file, malformed XML, no configuration root, or a key containing a quote that
        ' breaks the XPath expression.
        Dim valor As String = ""
        Try
            Dim doc As XmlDocument = loadConfigDocument()
            Dim nodo As XmlNode = doc.SelectSingleNode("configuration")
            ' The // search covers the whole document and takes the first add element with that
            ' key in document order, not only those under appSettings.
            Dim elemento As XmlElement = CType(nodo.SelectSingleNode(String.Format("//add[@key='{0}']", key)), XmlElement)
            If elemento IsNot Nothing Then
                valor = elemento.GetAttribute("value")
            Else
                valor = ""
            End If
        Catch ex As Exception
        End Try
        Return valor
    End Function

    ''' <summary>
    ''' Each call opens, edits and saves the whole file, so a group of calls is not atomic: if one
    ''' throws, the keys saved before it stay saved. Exceptions from opening or saving are not
    ''' caught here. Callers' values reach this method already converted to String.
    ''' </summary>
    Private Shared Sub GuardarParametro(ByVal key As String, ByVal value As String, ByVal RutaEjecutable As String)

        Dim configFile As Configuration

        ' A non-empty RutaEjecutable names an executable whose path plus .config is edited. An
        ' empty one edits the running program's own file.
        If RutaEjecutable <> "" Then
            configFile = ConfigurationManager.OpenExeConfiguration(RutaEjecutable)
        Else
            configFile = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        End If
        
        Dim settings As KeyValueConfigurationCollection = configFile.AppSettings.Settings

        ' if key already exists then change the value 
        ' otherwise create a new key
        If IsNothing(settings(key)) Then
            settings.Add(key, value)
        Else
            settings(key).Value = value
        End If

        ' save the changes
        configFile.Save(ConfigurationSaveMode.Modified)

    End Sub

#Region "SetConfiguration"

    ''' <summary>
    ''' Permite establecer la configuracion del programa que se utiliza
    ''' para abrir gavetero y enviar-recibir respuestas del POS
    ''' </summary>
    ''' <param name="Puerto"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarPuertoBridgeUSB(ByVal Puerto As Integer, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("PuertoBridgeUSB", Puerto, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite establecer el modo para aplicar actualizaciones
    ''' </summary>
    ''' <param name="Tipo"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarModoAplicarActualizacion(ByVal Tipo As Integer, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("ModoAplicarActualizacion", Tipo, RutaEjecutable)

    End Sub

    Public Shared Sub GuardarUsaApiJava(ByVal valor As Boolean, Optional ByVal RutaEjecutable As String = "")
        ' Writes the Boolean's String form, "True" or "False", which ObtenerUsaApiJava converts
        ' back directly.
        GuardarParametro("UsaApiJava", valor, RutaEjecutable)

    End Sub

    Public Shared Sub GuardarPuertoApiJava(ByVal valor As Integer, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("PuertoApiJava", valor, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite establecer el la URL del servicio que se llama para avisar que se realizo la actualizacion
    ''' </summary>
    ''' <param name="URL"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarURLServicioConfirmacion(ByVal URL As String, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("UrlServicioConfirmacion", URL, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite establecer la hora para aplicar una actualizacion
    ''' </summary>
    ''' <param name="Hora"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarHoraAplicarActualizacion(ByVal Hora As String, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("HoraAplicarActualizacion", Hora, RutaEjecutable)

    End Sub
    ''' <summary>
    ''' Establece si se enciende el modulo de impresion
    ''' </summary>
    ''' <param name="Imprime"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarBridgeImpresion(ByVal Imprime As Boolean, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("BridgeImpresion", Imprime, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite establecer el puerto donde se vincula el modulo de impresion
    ''' </summary>
    ''' <param name="Puerto"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarPuertoImpresion(ByVal Puerto As Integer, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("PuertoImpresion", Puerto, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite indicar al bridge si debe instalar automaticamente las actualizaciones
    ''' llegadas a trav&eacute;s de la USB, o debe aguardar una se&ntilde;al de la maquina POS
    ''' para iniciar la instalaci&oacute;n
    ''' </summary>
    ''' <param name="TipoActualizacion"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarActualizacionTipo(ByVal TipoActualizacion As Integer, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("TipoActualizacion", TipoActualizacion, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Establece si el Bridge deja de escuchar a las cajas o servidor de switch
    ''' </summary>
    ''' <param name="ModoInactivo"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarModoInactivo(ByVal ModoInactivo As Boolean, Optional ByVal RutaEjecutable As String = "")
        ' Written in lower case because ObtenerModoInactivo compares case-sensitively against
        ' "true".
        GuardarParametro("ModoInactivo", IIf(ModoInactivo, "true", "false"), RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Abstract que permite mandar a guardar la configuracion de configuraciones
    ''' relacionadas a la impresora por defecto
    ''' </summary>
    ''' <param name="NombreImpresora"></param>
    ''' <param name="TipoImpresora"></param>
    ''' <param name="CantidadCopias"></param>
    ''' <param name="MargenIzquierdo"></param>
    ''' <param name="SaltoDeLinea"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarImpresoraPorDefecto(ByVal NombreImpresora As String, ByVal TipoImpresora As Integer, ByVal CantidadCopias As Integer, ByVal MargenIzquierdo As Integer, ByVal SaltoDeLinea As Boolean, Optional ByVal RutaEjecutable As String = "")
        ' These are five separate saves; a failure part way leaves the earlier printer keys
        ' updated and the later ones unchanged.
        GuardarParametro("ImpresoraPorDefecto", NombreImpresora, RutaEjecutable)
        GuardarParametro("TipoImpresoraPorDefecto", Trim(TipoImpresora), RutaEjecutable)
        GuardarParametro("CantidadCopiasPorDefecto", Trim(CantidadCopias), RutaEjecutable)
        GuardarParametro("MargenIzquierdoImpresora", Trim(MargenIzquierdo), RutaEjecutable)
        ' Upper case works here because ObtenerSaltoDeLineaImpresora compares after ToUpper.
        GuardarParametro("SaltoDeLineaImpresora", IIf(SaltoDeLinea, "TRUE", "FALSE"), RutaEjecutable)


    End Sub

    ''' <summary>
    ''' Permite establecer la direccion publica del Bridge como proxy
    ''' </summary>
    ''' <param name="Direccion"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarDireccionBridgeProxy(ByVal Direccion As String, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("DireccionBridgeProxy", Direccion, RutaEjecutable)

    End Sub
    ''' <summary>
    ''' Permite establecer la ruta donde el bridge espera que se encuentre el programa
    ''' con el que se abre el gavetero o se imprime
    ''' </summary>
    ''' <param name="Programa"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarBridgePrograma(ByVal Programa As String, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("BridgePrograma", Programa, RutaEjecutable)

    End Sub

    Public Shared Function ObtenerPuertoBridgeUSB() As Integer
        ' Val gives 0 for an absent or non-numeric value, so an unset key reads as port 0.
        ObtenerPuertoBridgeUSB = Val(ObtenerConfig("PuertoBridgeUSB"))

    End Function

    ''' <summary>
    ''' Permite establecer el puerto donde se auto-conectan las cajas con el switch
    ''' </summary>
    ''' <param name="Tipo"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarPuertoBridgeProxy(ByVal Tipo As Integer, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("PuertoBridgeProxy", Tipo, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite establecer la ruta donde se descargan las actualizaciones
    ''' </summary>
    ''' <param name="Directorio"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarDirectorioDescarga(ByVal Directorio As String, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("DirectorioDescarga", Directorio, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite establecer el delay de milisegundos para que aparezcan los cuadros de actualizaciones
    ''' </summary>
    ''' <param name="Tipo"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarMiliSegundosLauncherDelay(ByVal Tipo As Integer, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("MiliSegundosLauncherDelay", Tipo, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite establecer la ruta donde el bridge aguarda el programa lanzador/actualizador
    ''' </summary>
    ''' <param name="Directorio"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarLauncherPrograma(ByVal Directorio As String, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("LauncherPrograma", Directorio, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite establecer los milisegundos que se dejan entre encuestas para datos de la caja o switch
    ''' </summary>
    ''' <param name="Tipo"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarMiliSegundosReEncuesta(ByVal Tipo As Integer, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("MiliSegundosReEncuesta", Tipo, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite establecer los segundos de tiempo de espera entre para conectarse a la caja
    ''' </summary>
    ''' <param name="Tipo"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarSegsTimeoutCnxPOS(ByVal Tipo As Integer, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("SegsTimeoutCnxPOS", Tipo, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite establecer los segundos de tiempo de espera entre para conectarse al switch
    ''' </summary>
    ''' <param name="Tipo"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarSegsTimeoutCnxSwitch(ByVal Tipo As Integer, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("SegsTimeoutCnxSwitch", Tipo, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite establecer la direccion del servidor que busca informacion
    ''' acerca de pendiente de aplicar actualizaciones
    ''' </summary>
    ''' <param name="Directorio"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarUrlServicioComprobacion(ByVal Directorio As String, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("UrlServicioComprobacion", Directorio, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite establcer la direccion del servidor que descarga las actualizaciones
    ''' </summary>
    ''' <param name="Directorio"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarUrlServicioDescarga(ByVal Directorio As String, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("UrlServicioDescarga", Directorio, RutaEjecutable)

    End Sub
    ''' <summary>
    ''' Permite indicar al bridge si actua como proxy, respondiendo peticiones de
    ''' otros bridges (como servidor de switchs)
    ''' </summary>
    ''' <param name="Tipo"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarUtilizaProxy(ByVal Tipo As Boolean, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("UtilizaBridgeProxy", IIf(Tipo, "true", "false"), RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite indicar al bridge si actua buscando cajas POS liberadas
    ''' </summary>
    ''' <param name="Tipo"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarModoRecuperacionAnteErrores(ByVal Tipo As Boolean, Optional ByVal RutaEjecutable As String = "")
        ' Lower case is needed because ObtenerModoRecuperacionAnteErrores compares
        ' case-sensitively.
        GuardarParametro("ModoRecuperacionAnteErrores", IIf(Tipo, "true", "false"), RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite indicar al bridge si despliega traza
    ''' </summary>
    ''' <param name="Tipo"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarTrazaEncendida(ByVal Tipo As Boolean, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("TrazaEncendida", IIf(Tipo, "true", "false"), RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Permite establecer la configuracion del programa para especificar el tipo de encriptacion
    '''  que se utilizara con el switch, las opciones son:
    ''' 0 - Encriptacion Bridge + BridgeProxy (switch)
    ''' 1 - Encriptacion Bridge + Bridge Uy (switch)
    ''' 2 - Webservice switch no encriptado (PayXpert)
    ''' </summary>
    ''' <param name="Tipo"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarTipoEncriptacionSwitch(ByVal Tipo As Integer, Optional ByVal RutaEjecutable As String = "")
        GuardarParametro("TipoEncriptacionSwitch", Tipo, RutaEjecutable)

    End Sub

    ''' <summary>
    ''' Retorna una lista con los puertos de los POS que se requiere realizar broadcast
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ObtenerListaPuertosPOSParaBroadcast() As List(Of Short)
        Dim StringList As String
        Dim ListaPuertos As New List(Of Short)
        StringList = ObtenerConfig("ListaPuertosPOSParaBroadcast")
        ' Entries are separated by ';'. For example, "9001; abc;;9002" gives 9001 and 9002, and
        ' the non-numeric and empty entries are skipped. A numeric entry outside -32768..32767
        ' makes CShort throw, and that is not caught. A missing key yields an empty list.
        Dim list As String() = StringList.Split(";")
        For Each s As String In list
            If IsNumeric(s) Then
                ListaPuertos.Add(CShort(s))


            End If
        Next
        Return ListaPuertos
    End Function
    ''' <summary>
    ''' Retorna una lista de los dispositivos con nombre conocido
    ''' , para asociar los numeros seriales
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ObtenerListaNombresDispositivo() As List(Of String)
        Dim StringList As String
        Dim ListaNombres As New List(Of String)
        StringList = ObtenerConfig("ListaNombresDispositivos")
        ' Names are trimmed and blank entries dropped: "A; B ;;" gives "A" and "B".
        Dim list As String() = StringList.Split(";")
        For Each s As String In list
            If Not String.IsNullOrEmpty(s.Trim) Then
                ListaNombres.Add(s.Trim)
            End If
        Next
        Return ListaNombres
    End Function
    ''' <summary>
    ''' Permite guardar la lista de puertos de los POS que se requiere realizar broadcast
    ''' </summary>
    ''' <param name="Puertos"></param>
    ''' <remarks></remarks>
    Public Shared Sub GuardarListaPuertosPOSParaBroadcast(ByVal Puertos As List(Of Short), Optional ByVal RutaEjecutable As String = "")
        Dim StringList As String = String.Empty
        ' An empty list stores an empty value rather than removing the key, and reading it back
        ' gives an empty list. A list that is Nothing throws on Count.
        If Puertos.Count > 0 Then
            ' For example, 9001 and 9002 are stored as "9001;9002", the format
            ' ObtenerListaPuertosPOSParaBroadcast parses.
            StringList = String.Join(";", Puertos)

        End If
        GuardarParametro("ListaPuertosPOSParaBroadcast", Trim(StringList), RutaEjecutable)
    End Sub
    ''' <summary>
    ''' Permite guardar una lista de nombres asociados a numeros de serie
    ''' </summary>
    ''' <param name="Nombres"></param>
    ''' <remarks></remarks>
    Friend Shared Sub GuardarListaNombresDispositivos(ByVal Nombres As List(Of String), Optional ByVal RutaEjecutable As String = "")


        Dim StringList As String = String.Empty
        If Nombres.Count > 0 Then
            ' This is the same ';' format ObtenerListaNombresDispositivo reads, so a name
            ' containing ';' comes back as two names.
            StringList = String.Join(";", Nombres)

        End If

        GuardarParametro("ListaNombresDispositivos", Trim(StringList), RutaEjecutable)
    End Sub
#End Region

#Region "GetConfiguration"
    ''' <summary>
    ''' Permite obtener el puerto donde se vincula el modulo de impresion
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerPuertoImpresion() As Integer
        ObtenerPuertoImpresion = Val(ObtenerConfig("PuertoImpresion"))

    End Function
    Friend Shared Function ObtenerPuertoApiJava() As Integer
        ' A missing or empty key is first saved as 2988, so the file gains the default and the
        ' next line reads it back.
        If ObtenerConfig("PuertoApiJava") = String.Empty Then
            GuardarPuertoApiJava(2988)
        End If
        ' The string is converted to Integer directly rather than through Val, so a non-numeric
        ' value in the file throws InvalidCastException.
        ObtenerPuertoApiJava = ObtenerConfig("PuertoApiJava")

    End Function
    Friend Shared Function ObtenerUsaApiJava() As Boolean
        If ObtenerConfig("UsaApiJava") = String.Empty Then
            ' Writes "False" when the key is absent, so the next line always has a value to
            ' convert.
            GuardarUsaApiJava(False)
        End If
        ' The direct conversion accepts "True" or "False" in any case; text that cannot be
        ' converted to Boolean throws InvalidCastException.
        ObtenerUsaApiJava = ObtenerConfig("UsaApiJava")

    End Function
    ''' <summary>
    ''' Permite obtener el modo para aplicar actualizaciones
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerModoAplicarActualizacion() As Integer
        If ObtenerConfig("ModoAplicarActualizacion") = String.Empty Then
            ' The default mode 1 is saved on the first read that finds the key empty.
            GuardarModoAplicarActualizacion(1)
        End If
        ObtenerModoAplicarActualizacion = Val(ObtenerConfig("ModoAplicarActualizacion"))


    End Function

    ''' <summary>
    ''' Permite obtener la hora para aplicar una actualizacion
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerHoraAplicarActualizacion() As String
        If ObtenerConfig("HoraAplicarActualizacion") = String.Empty Then
            ' Saving an empty value only makes sure the key exists in the file; the result is
            ' still "".
            GuardarHoraAplicarActualizacion(String.Empty)
        End If
        ObtenerHoraAplicarActualizacion = ObtenerConfig("HoraAplicarActualizacion")

    End Function


    ''' <summary>
    ''' Permite obtener el tipo de encriptacion
    '''  que se utilizara con el switch, las opciones son:
    ''' 0 - Encriptacion Bridge + BridgeProxy (switch)
    ''' 1 - Encriptacion Bridge + Bridge Uy (switch)
    ''' 2 - Webservice switch no encriptado (PayXpert)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerTipoEncriptacionSwitch() As Integer
        ' Val yields 0 for an absent or non-numeric value, so an unset key reads as option 0.
        ObtenerTipoEncriptacionSwitch = Val(ObtenerConfig("TipoEncriptacionSwitch"))

    End Function

    ''' <summary>
    ''' Permite obtener el tiempo de espera para conectarse al switch (por las dudas)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerSegsTimeoutCnxSwitch() As Integer
        ' Val parses leading digits only: "30s" gives 30 and "" gives 0.
        ObtenerSegsTimeoutCnxSwitch = Val(ObtenerConfig("SegsTimeoutCnxSwitch"))

    End Function

    ''' <summary>
    ''' Permite obtener el tiempo de espera para conectarse al POS (por las dudas)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerSegsTimeoutCnxPOS() As Integer
        ' Same parsing as the switch timeout: an absent key gives 0 seconds.
        ObtenerSegsTimeoutCnxPOS = Val(ObtenerConfig("SegsTimeoutCnxPOS"))

    End Function

    ''' <summary>
    ''' Indica si se enciende el modulo de impresion
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ObtenerBridgeImpresion() As Boolean
        ' Compared case-insensitively after trimming, so "true", " TRUE " and "True" all enable
        ' it; an absent key means False.
        Return (Trim(ObtenerConfig("BridgeImpresion")).ToUpper = "TRUE")

    End Function

    ''' <summary>
    ''' Indica si se enciende la pantalla de traza
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ObtenerTrazaEncendida() As Boolean
        Return (Trim(ObtenerConfig("TrazaEncendida")).ToUpper = "TRUE")

    End Function

    ''' <summary>
    ''' Indica si el bridge debe instalar automaticamente las actualizaciones
    ''' llegadas a trav&eacute;s de la USB, o debe aguardar una se&ntilde;al de la maquina POS
    ''' para iniciar la instalaci&oacute;n
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Friend Shared Function ObtenerTipoActualizacion() As Integer
        Dim TipoActualizacion As String = ObtenerConfig("TipoActualizacion")
        ' Only the exact text "0", after trimming, gives 0 (unsigned updates). Anything else,
        ' including an absent key or an unreadable file, gives 1, so the signature is checked.
        Return IIf(TipoActualizacion.Trim().Equals("0"), 0, 1)

    End Function
    ''' <summary>
    ''' Indica si el bridge debe dejar de escuchar cajas/servidor switch
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Friend Shared Function ObtenerModoInactivo() As Boolean
        Dim Inactivo As String = ObtenerConfig("ModoInactivo")
        ' Case-sensitive: only "true" after trimming counts, so "True" entered by hand reads as
        ' False.
        Return IIf(Not String.IsNullOrEmpty(Inactivo) AndAlso Inactivo.Trim().Equals("true"), True, False)

    End Function

    ''' <summary>
    ''' Indica si el bridge actua como proxy, respondiendo peticiones de
    ''' otros bridges (como servidor de switchs)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Friend Shared Function ObtenerUtilizaProxy() As Boolean
        Return (Trim(ObtenerConfig("UtilizaBridgeProxy")).ToUpper = "TRUE")
    End Function

    ''' <summary>
    ''' Permite obtener la direccion publica del Bridge como proxy
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Friend Shared Function ObtenerDireccionProxy() As String
        Return ObtenerConfig("DireccionBridgeProxy")

    End Function

    ''' <summary>
    ''' Permite obtener el puerto donde se auto-conectan las cajas con el switch
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ObtenerPuertoProxy() As Integer
        ' Converted implicitly rather than through Val, so an absent or non-numeric value throws
        ' InvalidCastException instead of returning 0.
        Return ObtenerConfig("PuertoBridgeProxy")

    End Function

    ''' <summary>
    ''' Permite obtener el la cantidad de copias que se deben sacar por defecto
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ObtenerCantidadDeCopiasPorDefecto() As Integer
        ' Val returns a Double, so a stored "2.7" is rounded on return to 3. Zero, absent or
        ' non-numeric values fall back to one copy.
        Dim CantidadCopias As Double = Val(ObtenerConfig("CantidadCopiasPorDefecto"))
        If CantidadCopias = 0 Then
            Return 1
        Else
            Return CantidadCopias
        End If
    End Function
    ''' <summary>
    ''' Permite obtener el codigo de impresora por defecto a utilizar
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ObtenerTipoImpresoraPorDefecto() As Integer
        Return Val(ObtenerConfig("TipoImpresoraPorDefecto"))
    End Function

    ''' <summary>
    ''' Permite obtener el nombre de la impresora a utilizar
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ObtenerImpresoraPorDefecto() As String
        Return ObtenerConfig("ImpresoraPorDefecto")
    End Function
    ''' <summary>
    ''' Permite obtener el valor del margen izquierdo
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ObtenerMargenIzquierdoImpresora() As Integer
        ' A non-blank MargenIzquierdoImpresoraSoloTexto takes precedence.
        ' GuardarImpresoraPorDefecto writes only MargenIzquierdoImpresora, so the other key comes
        ' only from the file itself. When both are blank the result is 0.
        If Trim(ObtenerConfig("MargenIzquierdoImpresoraSoloTexto")) = "" Then
            If Trim(ObtenerConfig("MargenIzquierdoImpresora")) = "" Then
                Return 0
            Else
                Return Val(ObtenerConfig("MargenIzquierdoImpresora"))
            End If
        Else
            Return Val(ObtenerConfig("MargenIzquierdoImpresoraSoloTexto"))
        End If
    End Function

    Friend Shared Function ObtenerComandoDeCorteImpresora() As String
        ' The precedence matches the margin: the SoloTexto key wins when non-blank, and the result
        ' is trimmed. When both are blank the result is "".
        If Trim(ObtenerConfig("ComandoDeCorteImpresoraSoloTexto")) = "" Then
            If Trim(ObtenerConfig("ComandoDeCorteImpresora")) = "" Then
                Return ""
            Else
                Return Trim(ObtenerConfig("ComandoDeCorteImpresora"))
            End If
        Else
            Return Trim(ObtenerConfig("ComandoDeCorteImpresoraSoloTexto"))
        End If
    End Function

    ''' <summary>
    ''' Permite indicar al bridge si debe saltar a nueva linea entre renglones de impresion
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ObtenerSaltoDeLineaImpresora() As Boolean
        ' An absent or blank value means line breaks stay on; otherwise only "TRUE", in any case,
        ' enables them.
        If Trim(ObtenerConfig("SaltoDeLineaImpresora")) = "" Then
            Return True
        Else
            Return Trim(ObtenerConfig("SaltoDeLineaImpresora")).ToUpper = "TRUE"
        End If
    End Function

    ''' <summary>
    ''' Permite obtener la direccion del servidor que busca informacion
    ''' acerca de pendiente de aplicar actualizaciones
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerUrlServicioComprobacion() As String
        Dim Url As String = ObtenerConfig("UrlServicioComprobacion")
        ' The check is case-insensitive and matches anywhere in the text. So ".../Comprobar"
        ' becomes ".../ComprobarV2", a URL already containing "v2" is left as is, and an empty
        ' setting becomes "V2".
        If Not Url.ToUpper.Contains("V2") Then
            Url = String.Concat(Url, "V2")
        End If
        Return Url
    End Function

    ''' <summary>
    ''' Permite obtener la direccion del servidor que descarga las actualizaciones
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerUrlServicioDescarga() As String
        Return ObtenerConfig("UrlServicioDescarga")

    End Function

    ''' <summary>
    ''' Permite obtener la direccion del servidor que busca informacion
    ''' acerca de la confirmacion de la aplicacion de la actualizacion
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerUrlServicioConfirmacion() As String
        If ObtenerConfig("UrlServicioConfirmacion") = String.Empty Then
            ' The default address is saved on the first read that finds the key empty, so later
            ' reads come straight from the file.
            GuardarURLServicioConfirmacion("http://updates.example:82/api/servicioPOS/ConfirmarActualizacionBridge")
        End If
        Return ObtenerConfig("UrlServicioConfirmacion")

    End Function

    ''' <summary>
    ''' Permite obtener los milisegundos que se dejan entre encuestas para datos de la caja o switch
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerMiliSegundosReEncuesta() As Integer
        Return Val(ObtenerConfig("MiliSegundosReEncuesta"))

    End Function

    ''' <summary>
    ''' Permite obtener la ruta donde se descargan las actualizaciones
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerDirectorioDescarga() As String
        Return ObtenerConfig("DirectorioDescarga")
    End Function

    ''' <summary>
    ''' Permite conocer la ruta donde el bridge espera que se encuentre el programa
    ''' con el que se abre el gavetero o se imprime
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerBridgePrograma() As String
        Return ObtenerConfig("BridgePrograma")
    End Function

    ''' <summary>
    ''' Permite conocer la ruta donde el bridge aguarda el programa lanzador/actualizador
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerLauncherPrograma() As String
        Return ObtenerConfig("LauncherPrograma")
    End Function

    ''' <summary>
    ''' Permite obtener el delay de milisegundos para que aparezcan los cuadros de actualizaciones
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ObtenerMiliSegundosLauncherDelay() As String
        ' Returned as the raw, unparsed string; an absent key gives "".
        Return ObtenerConfig("MiliSegundosLauncherDelay")

    End Function

#End Region

    Friend Shared Function ObtenerPublicKey() As String
        Dim key = ObtenerConfig("ArchivoClavePublica")
        ' The fallback file name is not written back, so the key stays absent in the file.
        If (String.IsNullOrEmpty(key)) Then
            key = "BRIDGE_SIGN_PUBLIC.key"
        End If

        Return key
    End Function

    ''' <summary>
    ''' Permite saber si el bridge actua buscando cajas POS liberadas
    ''' cuando no existe certeza de que ha sido liberada
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ObtenerModoRecuperacionAnteErrores() As Boolean
        Dim RecuperacionAnteError As String = Configuracion.ObtenerConfig("ModoRecuperacionAnteErrores")
        If String.IsNullOrEmpty(RecuperacionAnteError) Then
            ' An absent value means recovery mode is on, and that default is saved on this first
            ' read.
            Configuracion.GuardarModoRecuperacionAnteErrores(True)
            Return True
        Else
            ' Case-sensitive, like ObtenerModoInactivo: only "true" after trimming counts.
            Return IIf(RecuperacionAnteError.Trim().Equals("true"), True, False)
        End If
    End Function
End Class
