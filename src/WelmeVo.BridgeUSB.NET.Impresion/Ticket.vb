''' <summary>
''' A piece of text: TipoLetra 0 small, 1 medium, 2 large; FuenteLetra 0 or 1; FondoNegro prints
''' it reversed.
''' </summary>
Friend Class TextoTicket
    Public Property Texto As String
    Public Property TipoLetra As Integer
    Public Property FuenteLetra As Integer
    Public Property FondoNegro As Boolean
End Class

Friend Class CodBarrasTicket
    Public Enum Tipo_CodBarras
        Cod128
        CodQR
    End Enum

    Public Property TipoCodBarras As Tipo_CodBarras
    Public Property Texto As String
End Class

Friend Class ImagenTicket
    Public Property Imagen As Bitmap
End Class
