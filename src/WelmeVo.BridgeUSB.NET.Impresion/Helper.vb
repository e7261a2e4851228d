''' <summary>
''' Reads the voucher markup (see the README): one printed line per line of the voucher, whole
''' lines that cut the paper, print the logo, a bar code or a QR code, or switch the font, and
''' size and reverse modifiers inside text lines.
''' </summary>
Friend Class Helper

    Private Const CORTE_PAPEL As String = "<CORTE>"
    Private Const LOGO As String = "<LOGO>"
    Private Const COD_BARRAS As String = "<BARRAS>"
    Private Const COD_QR As String = "<QR>"
    Private Const CAMBIO_FUENTE As String = "<FUENTE>"
    Private Const MODIFICADORES As String = "(<C>|<M>|<G>|<N>|</N>)"
    Private Const RECURSO_LOGO As String = "WelmeVo.BridgeUSB.NET.Impresion.Logo.png"

    Public Function ObtenerLineasImpresion(ByVal DisVoucher As String) As List(Of String)
        If DisVoucher Is Nothing Then
            Return New List(Of String)
        End If
        Return DisVoucher.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None).ToList
    End Function

    ''' <summary>
    ''' Width in characters of the widest text line, without its modifiers. Cut, logo, code and
    ''' font lines are not counted.
    ''' </summary>
    Public Function CalcularAnchoLineaTicket(ByVal lineas As List(Of String)) As Integer
        Dim ancho As Integer = 0
        For Each linea In lineas
            If Not (EsCortePapel(linea) OrElse EsLogo(linea) OrElse EsCodBarras(linea) OrElse EsCodQR(linea) OrElse EsCambioFuente(linea)) Then
                ancho = Math.Max(ancho, ConstruirLineaConModificadores(linea, 0).Sum(Function(t) t.Texto.Length))
            End If
        Next
        Return ancho
    End Function

    Public Function EsCortePapel(ByVal linea As String) As Boolean
        Return linea.Trim = CORTE_PAPEL
    End Function

    Public Function EsLogo(ByVal linea As String) As Boolean
        Return linea.Trim = LOGO
    End Function

    Public Function EsCodBarras(ByVal linea As String) As Boolean
        Return linea.StartsWith(COD_BARRAS)
    End Function

    Public Function EsCodQR(ByVal linea As String) As Boolean
        Return linea.StartsWith(COD_QR)
    End Function

    Public Function EsCambioFuente(ByVal linea As String) As Boolean
        Return linea.Trim = CAMBIO_FUENTE
    End Function

    ''' <summary>
    ''' The logo is the image shipped inside this assembly.
    ''' </summary>
    Public Function ConstruirImagen() As ImagenTicket
        Return New ImagenTicket With {.Imagen = New Bitmap(GetType(Helper).Assembly.GetManifestResourceStream(RECURSO_LOGO))}
    End Function

    Public Function ConstruirCodBarras(ByVal linea As String) As CodBarrasTicket
        If EsCodQR(linea) Then
            Return New CodBarrasTicket With {.TipoCodBarras = CodBarrasTicket.Tipo_CodBarras.CodQR, .Texto = linea.Substring(COD_QR.Length)}
        End If
        Return New CodBarrasTicket With {.TipoCodBarras = CodBarrasTicket.Tipo_CodBarras.Cod128, .Texto = linea.Substring(COD_BARRAS.Length)}
    End Function

    ''' <summary>
    ''' Splits a text line at its modifiers. Each line starts small and not reversed; &lt;C&gt;,
    ''' &lt;M&gt; and &lt;G&gt; set the size (TipoLetra 0, 1, 2) and &lt;N&gt; ... &lt;/N&gt; prints
    ''' reversed, up to the next modifier or the end of the line.
    ''' </summary>
    Public Function ConstruirLineaConModificadores(ByVal linea As String, ByVal numeroFuente As Integer) As List(Of TextoTicket)
        Dim textos As New List(Of TextoTicket)
        Dim tipoLetra As Integer = 0
        Dim fondoNegro As Boolean = False
        For Each parte In Regex.Split(linea, MODIFICADORES)
            Select Case parte
                Case "<C>"
                    tipoLetra = 0
                Case "<M>"
                    tipoLetra = 1
                Case "<G>"
                    tipoLetra = 2
                Case "<N>"
                    fondoNegro = True
                Case "</N>"
                    fondoNegro = False
                Case ""
                Case Else
                    textos.Add(New TextoTicket With {.Texto = parte, .TipoLetra = tipoLetra, .FuenteLetra = numeroFuente, .FondoNegro = fondoNegro})
            End Select
        Next
        Return textos
    End Function

End Class
