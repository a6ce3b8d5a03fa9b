Imports LORVAVEX.CONSOFT.WinForms.DORVOVIK.Forms
Imports LORVAVEX.DORVOVIK.Forms

Public Class PositionGroupTests
    Public Sub New()
        Harness.Configure()
    End Sub

    ''' <summary>The rows of a source table and of its book, without BOOK_ID, are the same.</summary>
    Private Shared Sub AssertBookMatches(table As String, book As String, Optional where As String = "")
        ' Both tables are read ordered by ID. The book's BOOK_ID column is dropped, and each side
        ' is joined into text, so all other columns must match in order and value. A non-empty
        ' where must begin with " WHERE".
        Dim copy As DataTable = Harness.Query("SELECT * FROM " & book & where & " ORDER BY ID")
        copy.Columns.Remove("BOOK_ID")
        Dim text = Function(t As DataTable) String.Join(";", t.Rows.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray)))
        Assert.Equal(text(Harness.Query("SELECT * FROM " & table & where & " ORDER BY ID")), text(copy))
    End Sub

    ''' <summary>
    ''' The key is searched first, so an existing record is loaded and then modified, while a
    ''' missing key leaves the screen ready for a new one. Every record gets days 3 to 25, day items
    ''' 1 and 6, and the hours checked later.
    ''' </summary>
    Private Shared Sub Save(screen As PuestoGrupoForm, key As String, description As String, level As Integer, ParamArray permissions() As String)
        screen.txtClave.Text = key
        screen.btnBuscar.PerformClick()
        screen.txtDescripcion.Text = description
        screen.nudNivel.Value = level
        screen.nudDiaIni.Value = 3
        screen.nudDiaFin.Value = 25
        screen.clbDias.SetItemChecked(1, True)
        screen.clbDias.SetItemChecked(6, True)
        ' Today plus 7 hours and 30 seconds is 07:00:30, which the check after the search expects
        ' in HH:mm:ss form.
        screen.dtpHoraIni.Value = Today.AddHours(7).AddSeconds(30)
        screen.dtpHoraFin.Value = Today.AddHours(15)
        UserTests.Tick(screen.clbPermisos, permissions)
        screen.btnGuardar.PerformClick()
    End Sub

    ''' <summary>Two records created, found again, the second modified; the tables follow.</summary>
    Private Shared Sub CreateFindAndModify(screen As PuestoGrupoForm, p As String, table As String, key As String, book As String, relation As String, column As String)
        ' p1 gets level 4 and permission pA; p2 gets level 6 and permission pB.
        Save(screen, p & "1", "Uno", 4, p & "A")
        Save(screen, p & "2", "Dos", 6, p & "B")
        ' Searching p1 again reloads it from the database, so the assertion checks stored values,
        ' not what Save typed.
        screen.txtClave.Text = p & "1"
        screen.btnBuscar.PerformClick()
        Assert.Equal({"Uno", "4", "3", "25", "07:00:30", "15:00:00", p & "A"}, {screen.txtDescripcion.Text, CStr(screen.nudNivel.Value), CStr(screen.nudDiaIni.Value), CStr(screen.nudDiaFin.Value),
                     screen.dtpHoraIni.Value.ToString("HH:mm:ss"), screen.dtpHoraFin.Value.ToString("HH:mm:ss"), UserTests.Ticked(screen.clbPermisos)})
        Assert.Equal({1, 6}, screen.clbDias.CheckedIndices.Cast(Of Integer))
        screen.txtClave.Text = p & "2"
        screen.btnBuscar.PerformClick()
        screen.txtDescripcion.Text = "Dos bis"
        ' Afterwards p2 is expected to hold only pA and pC, so its earlier pB must be replaced,
        ' not kept.
        UserTests.Tick(screen.clbPermisos, p & "A", p & "C")
        screen.btnGuardar.PerformClick()
        Dim held = Function(k As String) Harness.Rows(String.Format("SELECT r.PERMISO_ID FROM {0} r JOIN {1} t ON t.ID=r.{2} WHERE t.{3}=@K ORDER BY r.PERMISO_ID", relation, table, column, key), "@K", k)
        Assert.Equal(UserTests.PermissionIds(p & "A"), held(p & "1"))
        Assert.Equal(UserTests.PermissionIds(p & "A", p & "C"), held(p & "2"))
        ' Column 2 of the source table is taken as the description that was just edited.
        Assert.Equal("Dos bis", Harness.Query("SELECT * FROM " & table & " WHERE " & key & "=@K", "@K", p & "2").Rows(0)(2))
        ' LIKE with the prefix limits the comparison to this test's records, e.g. PP1 and PP2.
        AssertBookMatches(table, book, " WHERE " & key & " LIKE '" & p & "%'")
        ' A key that is not found only shows the not-found message, which the harness records as
        ' the last one.
        screen.txtClave.Text = "NOEXISTE"
        screen.btnBuscar.PerformClick()
        Assert.Equal("No existe la clave NOEXISTE. Capture los datos para darla de alta.", Harness.Messages.Last())
    End Sub

    ''' <summary>
    ''' Each test creates its own pA, pB and pC under DORVOVIK, before the UI thread starts, so the
    ''' screen's permission list includes them.
    ''' </summary>
    Private Shared Sub AddPermissions(p As String)
        For Each key As String In {"A", "B", "C"}
            CLS_PERMISOS.Insert_(CLS_SISTEMA.GetSistemaId_("DORVOVIK"), p & key, "Permiso " & p & key)
        Next
    End Sub

    <Fact>
    Public Sub PositionsAreCreatedFoundAndModified()
        AddPermissions("PP")
        Harness.Run(
            Sub()
                Dim main As New xPWM100012
                Harness.Open(main)
                ' The position screen opens modally, so this click blocks. The harness timer hands
                ' the window to the second delegate, which runs every check and then closes it.
                Harness.Click(main, "&D. Puestos")
            End Sub,
            Sub(window) CreateFindAndModify(CType(window, xPWC280010), "PP", "dbTABPUESS", "CVEPUESS", "dbENC3", "dbREL_PERMISO_PUESTO", "PUESTO_ID"))
    End Sub

    <Fact>
    Public Sub GroupsAreCreatedFoundModifiedAndDeleted()
        AddPermissions("GG")
        Harness.Run(
            Sub()
                Dim main As New xPWM100012
                Harness.Open(main)
                ' The group screen opens modally even with a parent window.
                Dim options As New MenuOptions("AE") With {.ParentForm = main}
                options.PerformOption()
            End Sub,
            Sub(window)
                ' The window handed over is expected to be the group screen; the cast throws
                ' otherwise, and Run reports that failure.
                Dim screen As xPWC290010 = CType(window, xPWC290010)
                CreateFindAndModify(screen, "GG", "dbGROUPS", "GROUP_NAME", "dbENC2", "dbREL_PERMISO_GROUP", "GROUP_ID")
                ' The ID is read before the delete, because the deleted row can no longer be found
                ' by name. It must then be gone from the group table, its book and the relation
                ' table.
                Dim id As Object = Harness.Query("SELECT ID FROM dbGROUPS WHERE GROUP_NAME='GG1'").Rows(0)(0)
                screen.txtClave.Text = "GG1"
                screen.btnBuscar.PerformClick()
                screen.btnEliminar.PerformClick()
                For Each table As String In {"dbGROUPS WHERE ID", "dbENC2 WHERE ID", "dbREL_PERMISO_GROUP WHERE GROUP_ID"}
                    Assert.Equal(0, Harness.Query("SELECT * FROM " & table & "=@ID", "@ID", id).Rows.Count)
                Next
                Assert.Equal(1, Harness.Query("SELECT * FROM dbGROUPS WHERE GROUP_NAME='GG2'").Rows.Count)
            End Sub)
        ' Checked after Run returns: the delete's confirmation is the last recorded message.
        Assert.Equal("Registro eliminado", Harness.Messages.Last())
    End Sub

    <Fact>
    Public Sub SyncCopiesEveryUserPositionAndGroupToItsBook()
        ' These rows are changed directly in SQL, bypassing the screens, so the books are out of
        ' date until the sync runs.
        For Each sql As String In {"UPDATE dbTABPUESS SET DESPUESS='Cambiado' WHERE CVEPUESS='GEN'", "UPDATE dbGROUPS SET NIVEL=7 WHERE GROUP_NAME='ADMIN'",
                                   "INSERT INTO dbTABPASS (INICPW, NOMBREPW, LOGIN, PASET, PUESTO, NIVEL, DIAINI, DIAFIN, DIAS) VALUES ('SYN', 'Directo', 'syn', '', 1, 1, 1, 31, '       ')"}
            SqlHelper.ExecuteNonQuery(sql, CONFIG.CONN_STRING_PASS)
        Next
        Harness.Run(
            Sub()
                Dim main As New xPWM100012
                Harness.Open(main)
                Harness.Click(main, "&A. Sincronizar Book Usuarios")
            End Sub)
        ' Exactly one message is recorded, the one that ends the sync.
        Assert.Equal({"Sincronizacion terminada"}, Harness.Messages)
        AssertBookMatches("dbTABPASS", "dbENC1")
        AssertBookMatches("dbTABPUESS", "dbENC3")
        AssertBookMatches("dbGROUPS", "dbENC2")
    End Sub
End Class
