Imports LORVAVEX.CONSOFT.WinForms.DORVOVIK.Forms
Imports LORVAVEX.DORVOVIK.Forms

Public Class CatalogTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor points every CONFIG
    ''' connection at the test database before each test runs.
    ''' </summary>
    Public Sub New()
        Harness.Configure()
    End Sub

    ''' <summary>
    ''' Each entry is cast to String, so the list must hold only strings; the tests compare these
    ''' "KEY - Description" lines with the expected ones.
    ''' </summary>
    Private Shared Function Items(list As ListBox) As String()
        Return list.Items.Cast(Of String).ToArray()
    End Function

    ''' <summary>Adds a record with "Nuevo", or modifies the one whose line is given.</summary>
    Private Shared Sub Save(screen As DORVOVIK_NET.CatalogoForm, line As String, key As String, description As String)
        ' With no line, btnNuevo starts a blank record. Otherwise, selecting an existing line
        ' loads that record, so the save that follows modifies it rather than adding a new one.
        If line Is Nothing Then screen.btnNuevo.PerformClick() Else screen.lstRegistros.SelectedItem = line
        screen.txtClave.Text = key
        screen.txtDescripcion.Text = description
        screen.btnGuardar.PerformClick()
    End Sub

    <Fact>
    Public Sub SystemsAndTheirPermissionsAreAddedAndModified()
        Harness.Run(
            Sub()
                Dim main As New xPWM100012
                Harness.Open(main)
                Harness.Click(main, "B. Sistemas")
                ' Single() throws when the click opened no child or more than one, so each screen
                ' is closed before the next menu click.
                Dim systems As DORVOVIK_NET.PC160010 = CType(main.MdiChildren.Single(), DORVOVIK_NET.PC160010)
                Save(systems, Nothing, "NOMINA", "Nomina")
                ' Renaming NOMINA to NOMINA2 must change the same row. The query further down
                ' checks that no row with the old key remains.
                Save(systems, "NOMINA - Nomina", "NOMINA2", "Nomina dos")
                systems.Close()
                ' Reopening the screen reloads the list from the database, so the assertion checks
                ' stored data rather than what the closed screen held.
                Harness.Click(main, "B. Sistemas")
                Assert.Contains("NOMINA2 - Nomina dos", Items(CType(main.MdiChildren.Single(), DORVOVIK_NET.CatalogoForm).lstRegistros))
                Assert.Equal(0, Harness.Query("SELECT * FROM dbSISTEMAS WHERE CVESIS99='NOMINA'").Rows.Count)
                main.MdiChildren.Single().Close()

                Harness.Click(main, "&C. Permisos")
                Dim permissions As DORVOVIK_NET.PC150010 = CType(main.MdiChildren.Single(), DORVOVIK_NET.PC150010)
                ' The system text decides which system's permissions are listed and which system
                ' the new permissions are saved under.
                permissions.cboSistema.Text = "NOMINA2"
                Save(permissions, Nothing, "N1", "Altas")
                Save(permissions, Nothing, "N2", "Bajas")
                Save(permissions, "N1 - Altas", "N1", "Altas y cambios")
                permissions.Close()
                Harness.Click(main, "&C. Permisos")
                permissions = CType(main.MdiChildren.Single(), DORVOVIK_NET.PC150010)
                ' The reopened screen does not yet show NOMINA2's modified permission; it appears
                ' only once the system is chosen again.
                Assert.DoesNotContain("N1 - Altas y cambios", Items(permissions.lstRegistros))
                permissions.cboSistema.Text = "NOMINA2"
                Assert.Equal({"N1 - Altas y cambios", "N2 - Bajas"}, Items(permissions.lstRegistros))

                ' The user, position and group screens offer the permissions of CLAVE_SISTEMA.
                CONFIG.CLAVE_SISTEMA = "NOMINA2"
                ' All three screens are HorarioEditForm, so one loop checks that each one lists
                ' exactly these two permissions, in this order.
                For Each screen As HorarioEditForm In New HorarioEditForm() {New xPWC270010, New xPWC280010, New xPWC290010}
                    Harness.Open(screen)
                    Assert.Equal({"N1 - Altas y cambios", "N2 - Bajas"}, screen.clbPermisos.Items.Cast(Of String))
                    screen.Close()
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub SavingPermissionsKeepsThoseOfOtherSystems()
        ' This test uses only the data classes and opens no screen, so it needs no Harness.Run.
        CLS_SISTEMA.Insert_("OTRO", "Otro sistema")
        CLS_PERMISOS.Insert_(CLS_SISTEMA.GetSistemaId_("OTRO"), "O1", "De otro sistema")
        CLS_PERMISOS.Insert_(CLS_SISTEMA.GetSistemaId_("DORVOVIK"), "D1", "De este sistema")
        Dim other As CLS_PERMISOS = CLS_PERMISOS.GetPermisosByPuestoAndSystem_(CLS_SISTEMA.GetSistemaId_("OTRO"), 1)
        other.Permisos.Rows(0)("ASIGNADO") = 1
        other.SetPermisosPuesto_(1)
        Dim mine As CLS_PERMISOS = CLS_PERMISOS.GetPermisosByPuestoAndSystem_(CLS_SISTEMA.GetSistemaId_("DORVOVIK"), 1)
        mine.Permisos.Select("CLAVE='D1'")(0)("ASIGNADO") = 1
        ' Saving DORVOVIK's permissions for position 1 must not drop O1, which was saved just
        ' before for OTRO; the expected IDs include both.
        mine.SetPermisosPuesto_(1)
        Assert.Equal(UserTests.PermissionIds("O1", "D1"), Harness.Rows("SELECT PERMISO_ID FROM dbREL_PERMISO_PUESTO WHERE PUESTO_ID=1 ORDER BY PERMISO_ID"))
    End Sub
End Class
