' A settings form for choosing the default printer, the printer model, the number of copies, the
' left margin and the line-feed option. On load, CargarConfiguracion reads each stored value from
' Configuracion. It fills the printer list from the installed printers and the model list from a
' fixed set, preselecting the stored entries. On save, the margin is validated first, then every
' selection is written back in a single Configuracion call and the form closes.
Imports System.Drawing.Printing

Public Class frmConfiguracionImpresora

    ''' <summary>
    ''' Entry for the model combo: the combo shows NomTipoImpresora, and IdTipoImpresora is the
    ''' integer that gets stored.
    ''' </summary>
    Private Class TipoImpresoraItem
        Property IdTipoImpresora As Integer
        Property NomTipoImpresora As String
    End Class

    Private Sub frmConfiguracion_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CargarConfiguracion()
    End Sub

    Private Sub CargarConfiguracion()
        Dim strImpresoraPorDefecto As String = Configuracion.ObtenerImpresoraPorDefecto()
        Dim intTipoImpresora As Integer = Configuracion.ObtenerTipoImpresoraPorDefecto()
        Dim intCantidadDeCopias As Integer = Configuracion.ObtenerCantidadDeCopiasPorDefecto()

        CargarComboImpresoras(strImpresoraPorDefecto)
        CargarComboTipoImpresoras(intTipoImpresora)
        spinCantidadCopias.Value = intCantidadDeCopias
        txtMargen.Text = Configuracion.ObtenerMargenIzquierdoImpresora()
        chkSaltoDeLinea.Checked = Configuracion.ObtenerSaltoDeLineaImpresora()

    End Sub

    ''' <summary>
    ''' Adds eight fixed models with ids 0 to 7 in list order. Each model is selected as it is added
    ''' if its id equals the stored type, so a stored 4 selects "Epson". A stored value outside 0–7
    ''' leaves nothing selected, and saving then keeps that stored value.
    ''' </summary>
    Private Sub CargarComboTipoImpresoras(ByVal TipoImpresora As Integer)

        Me.cmbTipoImpresora.Items.Clear()
        ' Items are added directly, without a DataSource, so DisplayMember is what makes each
        ' entry show its name rather than the class name.
        Me.cmbTipoImpresora.ValueMember = "IdTipoImpresora"
        Me.cmbTipoImpresora.DisplayMember = "NomTipoImpresora"


        Dim itemGenerica As New TipoImpresoraItem
        itemGenerica.IdTipoImpresora = 0
        itemGenerica.NomTipoImpresora = "Tickets Generica"
        Me.cmbTipoImpresora.Items.Add(itemGenerica)
        If (TipoImpresora = itemGenerica.IdTipoImpresora) Then
            Me.cmbTipoImpresora.SelectedItem = itemGenerica
        End If

        Dim itemCitizen As New TipoImpresoraItem
        itemCitizen.IdTipoImpresora = 1
        itemCitizen.NomTipoImpresora = "Tickeadora Citizen"
        Me.cmbTipoImpresora.Items.Add(itemCitizen)
        If (TipoImpresora = itemCitizen.IdTipoImpresora) Then
            Me.cmbTipoImpresora.SelectedItem = itemCitizen
        End If

        Dim itemRongta As New TipoImpresoraItem
        itemRongta.IdTipoImpresora = 2
        itemRongta.NomTipoImpresora = "Rongta"
        Me.cmbTipoImpresora.Items.Add(itemRongta)
        If (TipoImpresora = itemRongta.IdTipoImpresora) Then
            Me.cmbTipoImpresora.SelectedItem = itemRongta
        End If

        Dim itemBematech As New TipoImpresoraItem
        itemBematech.IdTipoImpresora = 3
        itemBematech.NomTipoImpresora = "Bematech"
        Me.cmbTipoImpresora.Items.Add(itemBematech)
        If (TipoImpresora = itemBematech.IdTipoImpresora) Then
            Me.cmbTipoImpresora.SelectedItem = itemBematech
        End If

        Dim itemEpson As New TipoImpresoraItem
        itemEpson.IdTipoImpresora = 4
        itemEpson.NomTipoImpresora = "Epson"
        Me.cmbTipoImpresora.Items.Add(itemEpson)
        If (TipoImpresora = itemEpson.IdTipoImpresora) Then
            Me.cmbTipoImpresora.SelectedItem = itemEpson
        End If

        Dim itemStarMicronics As New TipoImpresoraItem
        itemStarMicronics.IdTipoImpresora = 5
        itemStarMicronics.NomTipoImpresora = "StarMicronics"
        Me.cmbTipoImpresora.Items.Add(itemStarMicronics)
        If (TipoImpresora = itemStarMicronics.IdTipoImpresora) Then
            Me.cmbTipoImpresora.SelectedItem = itemStarMicronics
        End If

        Dim itemLaserA4 As New TipoImpresoraItem
        itemLaserA4.IdTipoImpresora = 6
        itemLaserA4.NomTipoImpresora = "Laser A4"
        Me.cmbTipoImpresora.Items.Add(itemLaserA4)
        If (TipoImpresora = itemLaserA4.IdTipoImpresora) Then
            Me.cmbTipoImpresora.SelectedItem = itemLaserA4
        End If

        Dim itemSoloTexto As New TipoImpresoraItem
        itemSoloTexto.IdTipoImpresora = 7
        itemSoloTexto.NomTipoImpresora = "Tickets SoloTexto"
        Me.cmbTipoImpresora.Items.Add(itemSoloTexto)
        If (TipoImpresora = itemSoloTexto.IdTipoImpresora) Then
            Me.cmbTipoImpresora.SelectedItem = itemSoloTexto
        End If


    End Sub

    ''' <summary>
    ''' Builds the list as "Sin definir" at index 0, then the installed printers, then "NO IMPRIMIR"
    ''' last. Index 0 stays selected unless a printer name equals the stored name exactly. An empty
    ''' stored name therefore comes back as "Sin definir".
    ''' </summary>
    Private Sub CargarComboImpresoras(ByVal NomImpresora As String)

        Me.cmbImpresoras.Items.Clear()
        Me.cmbImpresoras.Items.Add("Sin definir")
        Me.cmbImpresoras.SelectedIndex = 0

        For Each NombreImpresora As String In PrinterSettings.InstalledPrinters

            Me.cmbImpresoras.Items.Add(NombreImpresora)

            If NomImpresora = NombreImpresora Then
                Me.cmbImpresoras.SelectedIndex = Me.cmbImpresoras.Items.Count - 1
            End If
        Next

        ' "NO IMPRIMIR" is stored as plain text like a printer name. It is added after the loop so
        ' it always sits last and can be reselected by index.
        Dim sinImpresora As String = "NO IMPRIMIR"
        Me.cmbImpresoras.Items.Add(sinImpresora)

        If (NomImpresora.Equals(sinImpresora)) Then
            Me.cmbImpresoras.SelectedIndex = Me.cmbImpresoras.Items.Count - 1
        End If

    End Sub

    Private Sub btnGuardar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGuardar.Click

        Dim strImpresoraPorDefecto As String = ""
        If Not (ValidarDato()) Then
            Exit Sub
        End If
        ' Index 0 ("Sin definir") saves an empty name. Any higher index, including "NO IMPRIMIR",
        ' saves the combo text as shown.
        If Me.cmbImpresoras.SelectedIndex > 0 Then
            strImpresoraPorDefecto = Me.cmbImpresoras.Text
        End If

        Dim item = DirectCast(Me.cmbTipoImpresora.SelectedItem, TipoImpresoraItem)
        ' With no model selected (a stored type outside the list), the stored type is kept.
        Dim intTipoImpresora As Integer = If(item Is Nothing, Configuracion.ObtenerTipoImpresoraPorDefecto(), item.IdTipoImpresora)
        Dim intCantidadDeCopias As Integer = 1
        ' The spin value is converted to Integer by this assignment.
        intCantidadDeCopias = Me.spinCantidadCopias.Value
        ' ValidarDato has already accepted the margin text as a number from 0 to 9, so CInt here
        ' only converts it, rounding any fraction. The last argument is always passed as an empty
        ' string.
        Configuracion.GuardarImpresoraPorDefecto(strImpresoraPorDefecto, intTipoImpresora, intCantidadDeCopias, CInt(txtMargen.Text), chkSaltoDeLinea.Checked, "")
        MsgBox("¡Configuración guardada correctamente!", MsgBoxStyle.Information)

        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns True only when the margin text is numeric and its Val value lies between 0 and 9
    ''' inclusive. For example, "12" fails the range check and "abc" fails IsNumeric. Either failure
    ''' shows a message and moves focus back to the margin box.
    ''' </summary>
    Private Function ValidarDato() As Boolean
        Dim bOk As Boolean = False
        If Not IsNumeric(txtMargen.Text) Then
            MsgBox("Margen Izquierdo Debe ser Valor Numerico", MsgBoxStyle.Information)
            txtMargen.Focus()
        Else
            If Not (Val(txtMargen.Text) >= 0 AndAlso Val(txtMargen.Text) <= 9) Then
                MsgBox("Margen Izquierdo Debe ser Valor 0 a 9", MsgBoxStyle.Information)
                txtMargen.Focus()
            Else
                bOk = True
            End If
        End If
        Return bOk
    End Function

End Class
