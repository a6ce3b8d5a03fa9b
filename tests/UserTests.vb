Imports LORVAVEX.CONSOFT.WinForms.DORVOVIK.Forms
Imports LORVAVEX.DORVOVIK.Forms

Public Class UserTests
    Public Sub New()
        Harness.Configure()
    End Sub

    ''' <summary>Ticks exactly the permissions whose keys are given.</summary>
    Public Shared Sub Tick(list As CheckedListBox, ParamArray keys() As String)
        For i As Integer = 0 To list.Items.Count - 1
            list.SetItemChecked(i, keys.Any(Function(k) list.Items(i).ToString.StartsWith(k & " - ")))
        Next
    End Sub

    ''' <summary>
    ''' Returns the key of each checked item, the text before its first space, joined by commas in
    ''' list order.
    ''' </summary>
    Public Shared Function Ticked(list As CheckedListBox) As String
        Return String.Join(",", list.CheckedItems.Cast(Of String).Select(Function(i) i.Split(" "c)(0)))
    End Function

    ''' <summary>
    ''' Looks up each key's ID and joins them with semicolons, the form the multi-row Harness.Rows
    ''' results are compared against below; an unknown key has no row and throws.
    ''' </summary>
    Public Shared Function PermissionIds(ParamArray keys() As String) As String
        Return String.Join(";", keys.Select(Function(k) Harness.Query("SELECT ID FROM dbPERMISOS WHERE CLAVE=@K", "@K", k).Rows(0)(0)))
    End Function

    <Fact>
    Public Sub UserIsCreatedFoundModifiedAndDeleted()
        ' Three permissions are created for the system first so the user screen's permission list
        ' has US1 to US3 to tick.
        Dim sistema As Integer = CLS_SISTEMA.GetSistemaId_("DORVOVIK")
        For Each key As String In {"US1", "US2", "US3"}
            CLS_PERMISOS.Insert_(sistema, key, "Permiso " & key)
        Next
        ' The {0} slot takes a table name, so the same column list checks dbTABPASS and dbENC1 row
        ' for row.
        Dim userRow As String = "SELECT ID, INICPW, NOMBREPW, LOGIN, PASET, EMAIL, PUESTO, NIVEL, DIAINI, DIAFIN, DIAS, HORAINI, HORAFIN, CODIGO, IDJEFE, USAR_EMAIL FROM {0} WHERE INICPW='JPR'"
        Harness.Run(
            Sub()
                ' The main window's menu item opens the user screen, which the second action
                ' receives.
                Dim main As New xPWM100012
                Harness.Open(main)
                Harness.Click(main, "A. Usuarios")
            End Sub,
            Sub(window)
                Dim screen As xPWC270010 = CType(window, xPWC270010)
                screen.txtClave.Text = "JPR"
                screen.btnBuscar.PerformClick()
                Assert.Equal("No existe la clave JPR. Capture los datos para darla de alta.", Harness.Messages.Last())
                screen.txtDescripcion.Text = "Juan Perez"
                screen.txtLogin.Text = "jperez"
                screen.txtPassword.Text = "secreto"
                screen.txtEmail.Text = "jp@example.com"
                screen.nudNivel.Value = 5
                screen.nudDiaIni.Value = 2
                screen.nudDiaFin.Value = 20
                ' Days are stored as one character per list item: checking indices 0 and 4 yields
                ' "X   X  " in DIAS.
                screen.clbDias.SetItemChecked(0, True)
                screen.clbDias.SetItemChecked(4, True)
                ' 8 and 17.5 hours past midnight are stored as 08:00:00 and 17:30:00.
                screen.dtpHoraIni.Value = Today.AddHours(8)
                screen.dtpHoraFin.Value = Today.AddHours(17.5)
                screen.txtCodigo.Text = "C-7"
                screen.nudJefe.Value = 3
                screen.chkUsarEmail.Checked = True
                Tick(screen.clbPermisos, "US1", "US2")
                screen.btnGuardar.PerformClick()

                Dim id As Integer = CInt(Harness.Query("SELECT ID FROM dbTABPASS WHERE INICPW='JPR'").Rows(0)(0))
                Dim saved As String = Harness.Rows(String.Format(userRow, "dbTABPASS"))
                ' PUESTO is 1 though no position was chosen, PASET holds the Codifica_ form of the
                ' password rather than the typed text, and the ticked email box is stored as 1.
                Assert.Equal(id & ",JPR,Juan Perez,jperez," & Funciones.Codifica_("secreto") & ",jp@example.com,1,5,2,20,X   X  ,08:00:00,17:30:00,C-7,3,1", saved)
                Assert.DoesNotContain("secreto", saved)
                Assert.Equal(saved, Harness.Rows(String.Format(userRow, "dbENC1")))
                Assert.Equal("1," & id, Harness.Rows("SELECT GROUP_ID, USER_ID FROM dbREL_GROUP_USER WHERE USER_ID=@ID", "@ID", id))
                Assert.Equal(PermissionIds("US1", "US2"), Harness.Rows("SELECT PERMISO_ID FROM dbREL_PERMISO_USER WHERE USER_ID=@ID ORDER BY PERMISO_ID", "@ID", id))

                ' Found again by initials, with every field as saved.
                screen.txtClave.Text = "JPR"
                screen.btnBuscar.PerformClick()
                ' On reload the password box shows the typed text again, and position and group
                ' display GEN and ADMIN.
                Assert.Equal({"Juan Perez", "jperez", "secreto", "jp@example.com", "C-7", "GEN", "ADMIN"}, {screen.txtDescripcion.Text, screen.txtLogin.Text, screen.txtPassword.Text, screen.txtEmail.Text, screen.txtCodigo.Text, screen.cboPuesto.Text, screen.cboGrupo.Text})
                ' NumericUpDown values are Decimal, hence the D suffixes.
                Assert.Equal({5D, 2D, 20D, 3D}, {screen.nudNivel.Value, screen.nudDiaIni.Value, screen.nudDiaFin.Value, screen.nudJefe.Value})
                Assert.Equal({0, 4}, screen.clbDias.CheckedIndices.Cast(Of Integer))
                Assert.Equal({"08:00", "17:30"}, {screen.dtpHoraIni.Value.ToString("HH:mm"), screen.dtpHoraFin.Value.ToString("HH:mm")})
                Assert.True(screen.chkUsarEmail.Checked)
                Assert.Equal("US1,US2", Ticked(screen.clbPermisos))

                ' Saving again updates both user tables and replaces the permission set, dropping
                ' US1 and adding US3.
                screen.txtDescripcion.Text = "Juan P. Ruiz"
                Tick(screen.clbPermisos, "US2", "US3")
                screen.btnGuardar.PerformClick()
                Assert.Contains("Juan P. Ruiz", Harness.Rows(String.Format(userRow, "dbENC1")))
                Assert.Equal(Harness.Rows(String.Format(userRow, "dbTABPASS")), Harness.Rows(String.Format(userRow, "dbENC1")))
                Assert.Equal(PermissionIds("US2", "US3"), Harness.Rows("SELECT PERMISO_ID FROM dbREL_PERMISO_USER WHERE USER_ID=@ID ORDER BY PERMISO_ID", "@ID", id))

                ' A user without a group relation row is still found.
                SqlHelper.ExecuteNonQuery("DELETE FROM dbREL_GROUP_USER WHERE USER_ID=" & id, CONFIG.CONN_STRING_PASS)
                ' The last message stays the save message, so a successful search adds none.
                screen.btnBuscar.PerformClick()
                Assert.Equal({"Registro guardado", "Juan P. Ruiz"}, {Harness.Messages.Last(), screen.txtDescripcion.Text})

                screen.btnEliminar.PerformClick()
                ' Each entry carries its key column so the query ends in "=@ID"; deletion must
                ' clear all four tables.
                For Each table As String In {"dbTABPASS WHERE ID", "dbENC1 WHERE ID", "dbREL_GROUP_USER WHERE USER_ID", "dbREL_PERMISO_USER WHERE USER_ID"}
                    Assert.Equal(0, Harness.Query("SELECT * FROM " & table & "=@ID", "@ID", id).Rows.Count)
                Next
            End Sub)
        ' After the first not-found notice come exactly two saves and one delete, confirming that
        ' searches for an existing user add no message.
        Assert.Equal({"Registro guardado", "Registro guardado", "Registro eliminado"}, Harness.Messages.Skip(1))
    End Sub
End Class
