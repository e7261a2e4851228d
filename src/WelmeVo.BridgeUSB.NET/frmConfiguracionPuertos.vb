''' <summary>
''' A settings dialog that edits two lists, the POS ports used for broadcast and the device names,
''' both read from and written to Configuracion. On construction it loads each list: a non-empty
''' list fills its list box and selects the custom option, while an empty one selects the "all"
''' option and disables the custom panel. The user adds entries with the add buttons and removes the
''' selected one with Delete. Accept saves both lists and closes; Cancel closes without saving.
''' </summary>
Public Class frmConfiguracionPuertos

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Must run after InitializeComponent, because it fills list boxes and sets radio buttons
        ' that only exist once that call returns.
        CargarDatos()
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Private Sub CargarDatos()
        Dim puertos As List(Of Short) = Configuracion.ObtenerListaPuertosPOSParaBroadcast()
        ' An empty stored list stands for "all ports". For example, a stored list of 9100 and 9101
        ' adds two items and selects the custom option.
        If puertos.Count > 0 Then
            For Each item As Short In puertos
                ListPuertos.Items.Add(item)
            Next
            RadioPersonalizado.Checked = True
            PanelPersonalizado.Enabled = True
        Else
            RadioTodos.Checked = True
            PanelPersonalizado.Enabled = False
        End If

        Dim nombres As List(Of String) = Configuracion.ObtenerListaNombresDispositivo()
        If nombres.Count > 0 Then
            For Each item As String In nombres
                ListNombres.Items.Add(item)
            Next
            RadioNombrePersonalizado.Checked = True
            PanelPersonalizadoNombre.Enabled = True
        Else
            RadioNombreTodos.Checked = True
            PanelPersonalizadoNombre.Enabled = False
        End If
    End Sub

    Private Sub BtnAceptar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAceptar.Click
        Dim listaPuertos As New List(Of Short)
        If (RadioPersonalizado.Checked = True) Then
            ' Every item is a Short, whether loaded or added by BtnAdd_Click through
            ' Convert.ToInt16, so the cast succeeds.
            listaPuertos = ListPuertos.Items.Cast(Of Short).ToList()
        End If
        ' With "all" selected an empty list is saved. A custom selection with no items also saves
        ' an empty list, so the next load shows "all".
        Configuracion.GuardarListaPuertosPOSParaBroadcast(listaPuertos, "")

        Dim listaNombres As New List(Of String)
        If (RadioNombrePersonalizado.Checked = True) Then
            listaNombres = ListNombres.Items.Cast(Of String).ToList()
        End If
        Configuracion.GuardarListaNombresDispositivos(listaNombres, "")

        MsgBox("¡Configuración guardada correctamente!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
        Me.Close()

    End Sub

    Private Sub BtnCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancelar.Click
        Me.Close()
    End Sub

#Region "Impresion"
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        ' Checks for duplicates by comparing display text, so a value of 9100 becomes "9100" and
        ' matches a stored Short 9100.
        If (ListPuertos.FindStringExact(CStr(NumPuerto.Value)).Equals(-1)) Then
            ListPuertos.Items.Add(Convert.ToInt16(NumPuerto.Value))
            ' Moves to the next port so repeated clicks add consecutive ports, but never past the
            ' control's Maximum.
            If NumPuerto.Value < NumPuerto.Maximum Then
                NumPuerto.Value = NumPuerto.Value + 1
            End If
        Else
            MessageBox.Show("Puerto " & CStr(NumPuerto.Value) & " ya esta en la lista")
        End If
    End Sub

    ''' <summary>
    ''' Keeps the panel usable only while the custom option is selected.
    ''' </summary>
    Private Sub RadioPersonalizado_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioPersonalizado.CheckedChanged
        If (RadioPersonalizado.Checked = True) Then
            PanelPersonalizado.Enabled = True
        Else
            PanelPersonalizado.Enabled = False
        End If
    End Sub

    Private Sub ListPuertos_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ListPuertos.KeyDown
        If (Not ListPuertos.SelectedIndex.Equals(-1)) Then
            If (e.KeyCode = Keys.Delete) Then
                ListPuertos.Items.RemoveAt(ListPuertos.SelectedIndex)
                If (ListPuertos.Items.Count > 0) Then
                    ' Reselects the first item so Delete can be pressed again without clicking.
                    ListPuertos.SelectedIndex = 0
                End If
            End If
        End If
    End Sub
#End Region

#Region "BrideUSB"
    Private Sub BtnAddNombre_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAddNombre.Click
        ' Names that are blank or only whitespace are ignored. The duplicate check and the stored
        ' value still use the untrimmed text, so " A" and "A" count as different names.
        If String.IsNullOrEmpty(TextNombre.Text.Trim()) Then Exit Sub
        ' FindStringExact ignores case, so "abc" is reported as a duplicate of "ABC".
        If (ListNombres.FindStringExact(TextNombre.Text).Equals(-1)) Then
            ListNombres.Items.Add(TextNombre.Text)
            TextNombre.Text = String.Empty
        Else
            MessageBox.Show("Nombre " & TextNombre.Text & " ya esta en la lista")
        End If
    End Sub

    Private Sub ListNombres_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ListNombres.KeyDown
        If (Not ListNombres.SelectedIndex.Equals(-1)) Then
            If (e.KeyCode = Keys.Delete) Then
                ' Works like the port list: removes the selected name, then selects the first
                ' remaining one.
                ListNombres.Items.RemoveAt(ListNombres.SelectedIndex)
                If (ListNombres.Items.Count > 0) Then
                    ListNombres.SelectedIndex = 0
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same toggle as for ports, applied to the name panel.
    ''' </summary>
    Private Sub RadioNombrePersonalizado_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioNombrePersonalizado.CheckedChanged
        If (RadioNombrePersonalizado.Checked = True) Then
            PanelPersonalizadoNombre.Enabled = True
        Else
            PanelPersonalizadoNombre.Enabled = False
        End If
    End Sub

#End Region
End Class
