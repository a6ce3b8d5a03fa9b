Imports LORVAVEX.PROCNASA.DataAccess

Namespace MINETRA.WinForms.Estuder.Forms
    ''' <summary>
    ''' Menu permissions of a user, position or group: pick one, tick the options of this system
    ''' (dbMENU) that it may use, save. The three screens differ only in what they pick and in the
    ''' relation table they save to, on the Estuder connection.
    ''' </summary>
    Public MustInherit Class MenuPermisosForm
        Inherits Form

        Protected Friend ReadOnly cboSujeto As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Top}
        Protected Friend ReadOnly clbMenu As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True}
        Protected Friend ReadOnly btnGuardar As New Button With {.Text = "Guardar", .Dock = DockStyle.Bottom}
        ''' <summary>
        ''' The relation table and the column in it that holds the subject's ID, set by each
        ''' subclass constructor and placed into the SQL text.
        ''' </summary>
        Private ReadOnly relacion, columna As String
        ''' <summary>
        ''' Rows are in the same order as the items of clbMenu, which Guardar_Click uses to map
        ''' checked indexes back to menu IDs.
        ''' </summary>
        Private menus As DataTable

        Protected Sub New(ByVal titulo As String, ByVal sujetosSql As String, ByVal relacion As String, ByVal columna As String)
            Text = titulo
            Size = New Size(420, 420)
            Me.relacion = relacion
            Me.columna = columna
            cboSujeto.DisplayMember = "NOMBRE"
            cboSujeto.ValueMember = "ID"
            ' Subjects load in the constructor; the query must return ID and NOMBRE columns.
            cboSujeto.DataSource = SqlHelper.ExecuteDatatable(sujetosSql, PROCNASA.CONFIG.CONN_STRING_SIST)
            Controls.AddRange(New Control() {clbMenu, cboSujeto, btnGuardar})
            AddHandler btnGuardar.Click, AddressOf Guardar_Click
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            ' The handler is attached only at load, after the constructor's binding, and the first
            ' display is called directly.
            AddHandler cboSujeto.SelectedIndexChanged, AddressOf Mostrar
            Mostrar(Me, e)
            MyBase.OnLoad(e)
        End Sub

        Private Sub Mostrar(ByVal sender As Object, ByVal e As EventArgs)
            clbMenu.Items.Clear()
            ' With no subject picked, for example when the list is empty, the menu list stays
            ' empty.
            If cboSujeto.SelectedValue Is Nothing Then Return
            ' The left join lists every option of this system, and ASIGNADO is 1 where the
            ' relation table has a row for this subject. For example, options A and B with only B
            ' linked show A unchecked and B checked.
            menus = SqlHelper.ExecuteDatatable(String.Format("SELECT m.ID, m.OPCION, m.DESCRIPCION, CASE WHEN r.MENU_ID IS NULL THEN 0 ELSE 1 END AS ASIGNADO " &
                "FROM dbMENU m LEFT JOIN {0} r ON r.MENU_ID=m.ID AND r.{1}=@ID WHERE m.CVESIS99=@SISTEMA ORDER BY m.OPCION", relacion, columna),
                PROCNASA.CONFIG.CONN_STRING_SIST, "@ID", cboSujeto.SelectedValue, "@SISTEMA", PROCNASA.CONFIG.CLAVE_SISTEMA)
            For Each dr As DataRow In menus.Rows
                clbMenu.Items.Add(dr("OPCION").ToString & " - " & dr("DESCRIPCION").ToString, CInt(dr("ASIGNADO")) = 1)
            Next
        End Sub

        Private Sub Guardar_Click(ByVal sender As Object, ByVal e As EventArgs)
            If cboSujeto.SelectedValue Is Nothing Then Return
            ' Saving replaces the subject's links to this system's options: they are removed
            ' first, then one row is inserted per checked item. Links to other systems' options
            ' are kept.
            SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE {1}=@ID AND MENU_ID IN (SELECT ID FROM dbMENU WHERE CVESIS99=@SISTEMA)", relacion, columna),
                PROCNASA.CONFIG.CONN_STRING_SIST, "@ID", cboSujeto.SelectedValue, "@SISTEMA", PROCNASA.CONFIG.CLAVE_SISTEMA)
            ' CheckedIndices follow item order, which is the row order of menus.
            For Each i As Integer In clbMenu.CheckedIndices
                SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO {0} (MENU_ID, {1}) VALUES (@MENU, @ID)", relacion, columna),
                    PROCNASA.CONFIG.CONN_STRING_SIST, "@MENU", menus.Rows(i)("ID"), "@ID", cboSujeto.SelectedValue)
            Next
            MessageBox.Show("Permisos de menu guardados", "Aviso")
        End Sub
    End Class

    ''' <summary>Menu permissions by user.</summary>
    Public Class xESC120011
        Inherits MenuPermisosForm
        Public Sub New()
            MyBase.New("Permisos de Menu por Usuario", "SELECT ID, INICPW AS NOMBRE FROM dbTABPASS ORDER BY INICPW", "dbREL_MENU_USER", "USER_ID")
        End Sub
    End Class

    ''' <summary>Menu permissions by position.</summary>
    Public Class xESC150011
        Inherits MenuPermisosForm
        Public Sub New()
            MyBase.New("Permisos de Menu por Puesto", "SELECT ID, CVEPUESS AS NOMBRE FROM dbTABPUESS ORDER BY CVEPUESS", "dbREL_MENU_PUESTO", "PUESTO_ID")
        End Sub
    End Class

    ''' <summary>Menu permissions by group.</summary>
    Public Class xESC140011
        Inherits MenuPermisosForm
        Public Sub New()
            MyBase.New("Permisos de Menu por Grupo", "SELECT ID, GROUP_NAME AS NOMBRE FROM dbGROUPS ORDER BY GROUP_NAME", "dbREL_MENU_GROUP", "GROUP_ID")
        End Sub
    End Class
End Namespace
