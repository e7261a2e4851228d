''' <summary>
''' Frames outgoing strings as start separator, zero-padded fixed-width decimal length, then
''' payload, and splits received text back into payloads by that length, with no end marker. Text
''' may arrive cut anywhere, so UnParsingDatosRecibidos keeps the unfinished tail in
''' _RestoDeMensajePartido and counts consecutive partial receives, carrying both between calls, so
''' data must be passed in arrival order.
''' </summary>
Public Class FMSeparaInicYLargo
    Inherits absFormateadorMensajes

    Private _SeparadorInicioMensaje As String
    Private _CantCaracteresLargo As Integer

    Public Sub New(ByVal SeparadorInicioMensaje As String, _
                   ByVal CantCaracteresLargo As Integer)
        Me._SeparadorInicioMensaje = SeparadorInicioMensaje
        Me._CantCaracteresLargo = CantCaracteresLargo
        Me.ValidarSeparadorYLargo()
        Me._RestoDeMensajePartido = ""
    End Sub
    Private Sub ValidarSeparadorYLargo()
        If _SeparadorInicioMensaje = "" Then Throw New Exception("DEBE ESPECIFICAR UN SEPARADOR DE INICIO!")
        If _CantCaracteresLargo <= 0 Then Throw New Exception("DEBE ESPECIFICARSE LA CANTIDAD DE CARACTERES DEL LARGO!")
    End Sub

    ''' <summary>
    ''' Start separator, then the payload's length in CantCaracteresLargo digits padded with
    ''' zeros, then the payload: with "#" and 3, "hola" becomes "#004hola".
    ''' </summary>
    Public Overrides Function ParsingDatosAEnviar(strDatos As String) As String
        Dim Largo As String = CStr(Len(strDatos)).PadLeft(_CantCaracteresLargo, "0"c)
        ' PadLeft never truncates, so with width 2 a 100-character payload gives "100" and throws.
        If Len(Largo) > _CantCaracteresLargo Then Throw New Exception("EL LARGO DEL MENSAJE NO CABE EN " & _CantCaracteresLargo & " CARACTERES")
        Return _SeparadorInicioMensaje + Largo + strDatos
    End Function

    ''' <summary>
    ''' Returns every whole message in the data. An unfinished one is kept for the next call,
    ''' with the same limit of partial receives as FMSeparaInicYSeparaFin.
    ''' </summary>
    Public Overrides Function UnParsingDatosRecibidos(strDatos As String) As List(Of String)
        Dim list As New List(Of String)
        ' With "#" and width 3 the header is 4, so "#004hola" yields Mid from 5 for 4, "hola", and
        ' the rest from 9 is empty, ending the loop.
        Dim LargoCabecera As Integer = Len(_SeparadorInicioMensaje) + _CantCaracteresLargo
        strDatos = _RestoDeMensajePartido + strDatos
        ' Cleared first, so any exception below discards the accumulated data.
        _RestoDeMensajePartido = ""

        While strDatos <> ""
            If Left(strDatos, Len(_SeparadorInicioMensaje)) <> _SeparadorInicioMensaje Then Throw New Exception("MENSAJE INCOMPLETO")
            Dim Largo As Integer = 0
            ' The length is parsed only once the whole header is present, and NumberStyles.None
            ' rejects signs and spaces; with a short header Largo stays 0 and the next test keeps
            ' the data.
            If Len(strDatos) >= LargoCabecera AndAlso Not Integer.TryParse(Mid(strDatos, Len(_SeparadorInicioMensaje) + 1, _CantCaracteresLargo),
                                                                          Globalization.NumberStyles.None, Nothing, Largo) Then
                Throw New Exception("LARGO DE MENSAJE INVALIDO")
            End If
            If Len(strDatos) < LargoCabecera OrElse Len(strDatos) < LargoCabecera + Largo Then
                ' Equal to the limit means three partial receives in a row, so the fourth throws.
                If _CantPartesAcumuladasHastaAhora = CANTIDAD_MAXIMA_PARTES_MENSAJE Then
                    _CantPartesAcumuladasHastaAhora = 0
                    Throw New Exception("LLEGARON (" + CStr(CANTIDAD_MAXIMA_PARTES_MENSAJE) + ") MENSAJES INCOMPLETOS, SE DESCARTARAN " _
                                        + "PORQUE SUPERA EL MAXIMO (" + CStr(CANTIDAD_MAXIMA_PARTES_MENSAJE) + " PARTES)")
                End If
                _CantPartesAcumuladasHastaAhora += 1
                _RestoDeMensajePartido = strDatos
                Return list
            End If
            list.Add(Mid(strDatos, LargoCabecera + 1, Largo))
            _CantPartesAcumuladasHastaAhora = 0
            strDatos = Mid(strDatos, LargoCabecera + Largo + 1)
        End While

        _CantPartesAcumuladasHastaAhora = 0
        Return list
    End Function

End Class
