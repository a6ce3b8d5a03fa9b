Imports LORVAVEX.PROCNASA.Classes

Namespace CONSOFT.WinForms.DORVOVIK.Forms
    ''' <summary>
    ''' What the user, position and group screens share: find a record by its key, save it (Insert
    ''' while it is new, Update once it exists), delete it, and its level, days, weekdays, hours and
    ''' the permissions of this system (CLAVE_SISTEMA).
    ''' </summary>
    Public MustInherit Class HorarioEditForm
        Inherits Form

        ''' <summary>
        ''' Two-column grid: AddField puts each caption in column 0 and its control in column 1 of a
        ''' new row.
        ''' </summary>
        Protected ReadOnly fields As New TableLayoutPanel With {.ColumnCount = 2, .Dock = DockStyle.Fill, .AutoScroll = True}
        Protected Friend ReadOnly txtClave As New TextBox
        Protected Friend ReadOnly txtDescripcion As New TextBox With {.Width = 250}
        ''' <summary>
        ''' Capped at 99, which is also the level of a new record. Mostrar clamps larger stored
        ''' levels to this cap.
        ''' </summary>
        Protected Friend ReadOnly nudNivel As New NumericUpDown With {.Maximum = 99}
        ''' <summary>
        ''' Days of the month, 1 to 31. Mostrar throws if a record holds a day outside this range,
        ''' because NumericUpDown rejects values beyond its limits.
        ''' </summary>
        Protected Friend ReadOnly nudDiaIni As New NumericUpDown With {.Minimum = 1, .Maximum = 31}
        Protected Friend ReadOnly nudDiaFin As New NumericUpDown With {.Minimum = 1, .Maximum = 31}
        ''' <summary>
        ''' Seven weekday items, Monday first. The index order matches the dias array in Mostrar and
        ''' the characters Tomar writes to m_DIAS.
        ''' </summary>
        Protected Friend ReadOnly clbDias As New CheckedListBox With {.Height = 110}
        ''' <summary>
        ''' Only the time of day is used; Mostrar places it on today's date.
        ''' </summary>
        Protected Friend ReadOnly dtpHoraIni As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "HH:mm:ss", .ShowUpDown = True}
        Protected Friend ReadOnly dtpHoraFin As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "HH:mm:ss", .ShowUpDown = True}
        Protected Friend ReadOnly clbPermisos As New CheckedListBox With {.Width = 250, .Height = 100}
        Protected Friend ReadOnly btnBuscar As New Button With {.Text = "Buscar"}
        Protected Friend ReadOnly btnGuardar As New Button With {.Text = "Guardar"}
        Protected Friend ReadOnly btnEliminar As New Button With {.Text = "Eliminar"}
        ' The record on the screen; its ID is 0 while it is new.
        Protected Friend registro As CLS_HORARIO

        ''' <summary>
        ''' clave and descripcion become the captions of the first two fields, so each screen labels
        ''' its key and description in its own way.
        ''' </summary>
        Protected Sub New(ByVal titulo As String, ByVal clave As String, ByVal descripcion As String)
            Text = titulo
            Size = New Size(480, 640)
            clbDias.Items.AddRange(New Object() {"Lunes", "Martes", "Miercoles", "Jueves", "Viernes", "Sabado", "Domingo"})
            AddField(clave, txtClave)
            AddField(descripcion, txtDescripcion)
            AddField("Nivel", nudNivel)
            AddField("Dia inicial", nudDiaIni)
            AddField("Dia final", nudDiaFin)
            AddField("Dias", clbDias)
            AddField("Hora inicial", dtpHoraIni)
            AddField("Hora final", dtpHoraFin)
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
            buttons.Controls.AddRange(New Control() {btnBuscar, btnGuardar, btnEliminar})
            Controls.Add(fields)
            Controls.Add(buttons)
            AddHandler btnBuscar.Click, AddressOf Buscar_Click
            AddHandler btnGuardar.Click, AddressOf Guardar_Click
            AddHandler btnEliminar.Click, AddressOf Eliminar_Click
        End Sub

        ''' <summary>
        ''' Each call grows the grid by one row, so fields appear in call order. Base fields come
        ''' first, then the fields a subclass adds in its constructor, then Permisos, which is added
        ''' in OnLoad.
        ''' </summary>
        Protected Sub AddField(ByVal caption As String, ByVal control As Control)
            fields.RowCount += 1
            fields.Controls.Add(New Label With {.Text = caption, .AutoSize = True}, 0, fields.RowCount - 1)
            fields.Controls.Add(control, 1, fields.RowCount - 1)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            ' Added here rather than in the constructor so that the permissions list comes after
            ' any fields a subclass adds in its own constructor.
            AddField("Permisos", clbPermisos)
            ' The screen starts with an empty record from the subclass's Nuevo, so Mostrar always
            ' has a record to show.
            registro = Nuevo("")
            Mostrar()
            MyBase.OnLoad(e)
        End Sub

        ''' <summary>The record with this key, or Nothing when there is none.</summary>
        Protected MustOverride Function Buscar(ByVal clave As String) As CLS_HORARIO
        ''' <summary>
        ''' Returns a new, unsaved record (ID 0) carrying the given key.
        ''' </summary>
        Protected MustOverride Function Nuevo(ByVal clave As String) As CLS_HORARIO
        ''' <summary>
        ''' Returns the permission rows of this system for the given id, with the CLAVE, DESCRIPCION
        ''' and ASIGNADO columns that Mostrar reads.
        ''' </summary>
        Protected MustOverride Function LeerPermisos(ByVal sistemaId As Integer, ByVal id As Integer) As CLS_PERMISOS
        ''' <summary>
        ''' Returns the number of rows removed; Eliminar_Click treats a result above 0 as success.
        ''' </summary>
        Protected MustOverride Function Eliminar() As Integer

        ''' <summary>Shows the record; screens with more fields show them too.</summary>
        Protected Overridable Sub Mostrar()
            ' For example, a stored level of 150 shows as 99, and saving then writes 99.
            nudNivel.Value = Math.Min(registro.m_NIVEL, nudNivel.Maximum)
            nudDiaIni.Value = registro.m_DIAINI
            nudDiaFin.Value = registro.m_DIAFIN
            ' The checks are filled from the seven Boolean fields, while Tomar writes the days
            ' back through the m_DIAS string.
            Dim dias() As Boolean = {registro.m_LUNES, registro.m_MARTES, registro.m_MIERCOLES, registro.m_JUEVES, registro.m_VIERNES, registro.m_SABADO, registro.m_DOMINGO}
            For i As Integer = 0 To 6
                clbDias.SetItemChecked(i, dias(i))
            Next
            dtpHoraIni.Value = Today.Add(registro.m_HORAINI.TimeOfDay)
            dtpHoraFin.Value = Today.Add(registro.m_HORAFIN.TimeOfDay)
            ' Permissions are read again on every show, so they follow the current record's ID. A
            ' new record asks with ID 0.
            registro.m_PERMISOS = LeerPermisos(CLS_SISTEMA.GetSistemaId_(PROCNASA.CONFIG.CLAVE_SISTEMA), registro.ID)
            clbPermisos.Items.Clear()
            For Each dr As DataRow In registro.m_PERMISOS.Permisos.Rows
                ' Item i mirrors row i of the permission table, and Tomar relies on this to write
                ' the checks back by index.
                clbPermisos.Items.Add(dr("CLAVE").ToString & " - " & dr("DESCRIPCION").ToString, CInt(dr("ASIGNADO")) = 1)
            Next
        End Sub

        ''' <summary>Takes the screen into the record; the key only while the record is new.</summary>
        Protected Overridable Sub Tomar()
            registro.m_NIVEL = CInt(nudNivel.Value)
            registro.m_DIAINI = CInt(nudDiaIni.Value)
            registro.m_DIAFIN = CInt(nudDiaFin.Value)
            ' One character per weekday, Monday first. With Monday and Friday checked, this builds
            ' "X   X  ".
            registro.m_DIAS = ""
            For i As Integer = 0 To 6
                registro.m_DIAS &= If(clbDias.GetItemChecked(i), "X", " ")
            Next
            registro.m_HORAINI = dtpHoraIni.Value
            registro.m_HORAFIN = dtpHoraFin.Value
            For i As Integer = 0 To clbPermisos.Items.Count - 1
                ' Writes 1 or 0 into ASIGNADO of the same row index that Mostrar listed.
                registro.m_PERMISOS.Permisos.Rows(i)("ASIGNADO") = If(clbPermisos.GetItemChecked(i), 1, 0)
            Next
        End Sub

        Private Sub Buscar_Click(ByVal sender As Object, ByVal e As EventArgs)
            ' An unknown key gives Nothing. The screen then switches to a new record with that
            ' key, so the user can fill it in and save.
            registro = Buscar(txtClave.Text.Trim)
            If registro Is Nothing Then
                MessageBox.Show("No existe la clave " & txtClave.Text.Trim & ". Capture los datos para darla de alta.", "Aviso")
                registro = Nuevo(txtClave.Text.Trim)
            End If
            Mostrar()
        End Sub

        Private Sub Guardar_Click(ByVal sender As Object, ByVal e As EventArgs)
            Tomar()
            ' ID 0 picks Insert and any other ID picks Update; only a count above 0 counts as
            ' saved.
            If If(registro.ID = 0, registro.Insert(), registro.Update()) > 0 Then
                ' The record is reloaded by key so the screen gets the stored ID and permissions.
                ' This is what makes later saves of a newly inserted record go through Update.
                registro = Buscar(txtClave.Text.Trim)
                Mostrar()
                MessageBox.Show("Registro guardado", "Aviso")
            End If
        End Sub

        Private Sub Eliminar_Click(ByVal sender As Object, ByVal e As EventArgs)
            ' A record that was never saved has nothing to delete.
            If registro.ID = 0 Then Return
            If Eliminar() > 0 Then
                ' After a delete, the screen returns to an empty new record.
                registro = Nuevo("")
                Mostrar()
                MessageBox.Show("Registro eliminado", "Aviso")
            End If
        End Sub
    End Class

    ''' <summary>Positions and groups: a key and a description besides the schedule.</summary>
    Public MustInherit Class PuestoGrupoForm
        Inherits HorarioEditForm

        ''' <summary>
        ''' Positions and groups both use the captions Clave and Descripcion.
        ''' </summary>
        Protected Sub New(ByVal titulo As String)
            MyBase.New(titulo, "Clave", "Descripcion")
        End Sub

        Protected Overrides Sub Mostrar()
            ' The record must be a CLS_PUESTO (CLS_GROUP derives from it); otherwise the cast
            ' throws.
            txtClave.Text = CType(registro, CLS_PUESTO).Clave
            txtDescripcion.Text = CType(registro, CLS_PUESTO).Descripcion
            MyBase.Mostrar()
        End Sub

        ''' <summary>
        ''' Copies the key and description first; the base then fills the level, days, hours and
        ''' permissions.
        ''' </summary>
        Protected Overrides Sub Tomar()
            If registro.ID = 0 Then CType(registro, CLS_PUESTO).Clave = txtClave.Text.Trim
            CType(registro, CLS_PUESTO).Descripcion = txtDescripcion.Text.Trim
            MyBase.Tomar()
        End Sub
    End Class
End Namespace
