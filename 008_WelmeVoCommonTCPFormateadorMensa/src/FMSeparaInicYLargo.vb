Public Class FMSeparaInicYLargo
    Inherits absFormateadorMensajes

    Private _SeparadorInicioMensaje As String
    Private _CantCaracteresLargo As Integer

    ''' <summary>
    ''' Validation runs inside New, so a bad separator or a width of zero or less throws and no
    ''' instance is created.
    ''' </summary>
    Public Sub New(ByVal SeparadorInicioMensaje As String, _
                   ByVal CantCaracteresLargo As Integer)
        Me._SeparadorInicioMensaje = SeparadorInicioMensaje
        Me._CantCaracteresLargo = CantCaracteresLargo
        Me.ValidarSeparadorYLargo()
        Me._RestoDeMensajePartido = ""
    End Sub
    Private Sub ValidarSeparadorYLargo()
        ' In Visual Basic a Nothing separator also compares equal to "" and is rejected here.
        If _SeparadorInicioMensaje = "" Then Throw New Exception("DEBE ESPECIFICAR UN SEPARADOR DE INICIO!")
        If _CantCaracteresLargo <= 0 Then Throw New Exception("DEBE ESPECIFICARSE LA CANTIDAD DE CARACTERES DEL LARGO!")
    End Sub

    Public Overrides Function ParsingDatosAEnviar(strDatos As String) As String
        Throw New InvalidOperationException
    End Function

    Public Overrides Function UnParsingDatosRecibidos(strDatos As String) As List(Of String)
        Throw New InvalidOperationException
    End Function

End Class
