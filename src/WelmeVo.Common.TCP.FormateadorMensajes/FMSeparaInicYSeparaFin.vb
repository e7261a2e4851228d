Public Class FMSeparaInicYSeparaFin
    Inherits absFormateadorMensajes

    Private _SeparadorInicioMensaje As String
    Private _SeparadorFinMensaje As String

    Public Sub New(ByVal SeparadorInicioMensaje As String, _
                   ByVal SeparadorFinMensaje As String)
        Me._SeparadorInicioMensaje = SeparadorInicioMensaje
        Me._SeparadorFinMensaje = SeparadorFinMensaje
        Me.ValidarSeparadores()
        Me._RestoDeMensajePartido = ""
    End Sub
    Private Sub ValidarSeparadores()
        If _SeparadorInicioMensaje = "" Or _SeparadorFinMensaje = "" Then Throw New Exception("DEBEN ESPECIFICARSE " _
                                                                             + "LOS DOS SEPARADORES")
        If _SeparadorInicioMensaje = _SeparadorFinMensaje Then Throw New Exception("LOS SEPARADORES DE INICIO Y FIN DEBEN SER DISTINTOS")
    End Sub

    Public Overrides Function ParsingDatosAEnviar(strDatos As String) As String
        ' Payloads holding either separator are rejected, since the receiver would split them at
        ' that point.
        Me.ControlarQueNoContegaCaracteresSeparadores(strDatos)
        Return _SeparadorInicioMensaje + strDatos + _SeparadorFinMensaje
    End Function
    Private Sub ControlarQueNoContegaCaracteresSeparadores(ByVal strDatos As String)
        If strDatos.IndexOf(_SeparadorInicioMensaje) <> -1 Then Throw New Exception("MENSAJE NO PUEDE CONTENER EL SEPARADOR DE INICIO EN SU CONTENIDO")
        If strDatos.IndexOf(_SeparadorFinMensaje) <> -1 Then Throw New Exception("MENSAJE NO PUEDE CONTENER EL SEPARADOR DE FIN EN SU CONTENIDO")
    End Sub

    ''' <summary>
    ''' Example with start "&lt;" and end "&gt;": "&lt;a&gt;&lt;b" becomes "&gt;&lt;a&gt;&lt;b" and
    ''' splits on "&gt;&lt;" into "a" and "b". "a" is returned and "&lt;b" is kept. A later "c&gt;"
    ''' gives "&lt;bc&gt;" and returns "bc".
    ''' </summary>
    Public Overrides Function UnParsingDatosRecibidos(strDatos As String) As List(Of String)
        Dim list As New List(Of String)
        Dim flagEsMensajePartido As Boolean = False

        'agrego al inicio del mensaje lo que traiga del mensaje anterior partido (si existe)
        'esto porque hasta que cumpla con esta condicion...
        strDatos = _RestoDeMensajePartido + strDatos
        ' This is cleared before the start check, so data that doesn't begin with the start
        ' separator throws and the stored fragment is lost.
        _RestoDeMensajePartido = ""

        'si el mensaje (acumulado con lo de antes, si estaba partido) no cumple con la condicion...
        If Left(strDatos, Len(_SeparadorInicioMensaje)) <> (_SeparadorInicioMensaje) Then _
            Throw New Exception("MENSAJE INCOMPLETO")
        'ya lo cumplio, y ademas estamos seguros que al inicio tiene el separador inicio

        '//////////////algoritmo para determinar si el mensaje actual esta partido, y si es el caso
        '//////////////quedarse con la parte inicial/////////////////////////////////////////////
        'agrego un separador fin al principio, que me sirve en el algoritmo...
        strDatos = _SeparadorFinMensaje + strDatos
        'ahora veo si el subpuesto al final muestra un separador FIN o no
        If Right(strDatos, Len(_SeparadorFinMensaje)) = _SeparadorFinMensaje Then
            'significa q no esta partido el mensaje, o sea, llego entero
            strDatos = strDatos + _SeparadorInicioMensaje
            Me._CantPartesAcumuladasHastaAhora = 0
        Else
            'el mensaje esta partido arbitrariamente entonce me quedo con lo de antes de la coma
            'y lo guardo para sgte iteraciones
            flagEsMensajePartido = True
        End If
        '//////////////fin algoritmo para determinar si el mensaje actual esta partido, y si es el caso
        '//////////////quedarse con la parte inicial/////////////////////////////////////////////


        Dim str() As String = {_SeparadorFinMensaje + _SeparadorInicioMensaje}
        ' Empty pieces are kept, so data that ends right after a start separator ("<a><") has an
        ' empty last piece for the message still to come. Empty pieces are never added, so an
        ' empty payload like "<>" yields no message.
        Dim arr() As String = strDatos.Split(str, StringSplitOptions.None)

        Dim contEncontrados As Integer = 1
        For Each s As String In arr
            If contEncontrados = arr.Count And flagEsMensajePartido Then
                ' The fourth partial receive of one message throws. The count resets when data ends
                ' with the end separator, when a message is completed and when it throws, so only
                ' a receive that completes no message can throw.
                If Me._CantPartesAcumuladasHastaAhora = absFormateadorMensajes.CANTIDAD_MAXIMA_PARTES_MENSAJE Then
                    Me._CantPartesAcumuladasHastaAhora = 0
                    Throw New Exception("LLEGARON (" + CStr(absFormateadorMensajes.CANTIDAD_MAXIMA_PARTES_MENSAJE) + ") MENSAJES " _
                                        + "SIN CARACTER DE FIN, SE DESCARTARAN PORQUE SUPERA EL MAXIMO (" _
                                        + CStr(absFormateadorMensajes.CANTIDAD_MAXIMA_PARTES_MENSAJE) + " PARTES) DE PARTES " _
                                        + "PERMITIDAS")
                Else
                    Me._CantPartesAcumuladasHastaAhora += 1
                    ' The split removed the start separator, so it is put back for the next call's
                    ' start check.
                    _RestoDeMensajePartido = _SeparadorInicioMensaje + s
                    Exit For
                End If
            End If
            'miro si llegue al ultimo encontrado y el mensaje está partido
            If s <> "" Then
                list.Add(s)
                Me._CantPartesAcumuladasHastaAhora = 0
            End If
            contEncontrados += 1
        Next

        Return list
    End Function

End Class
