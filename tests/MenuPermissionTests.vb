Imports LORVAVEX.DORVOVIK.Forms
Imports LORVAVEX.MINETRA.WinForms.Estuder.Forms

Public Class MenuPermissionTests
    Public Sub New()
        Harness.Configure()
        ' The database persists between tests, so MN1 and MN2 are inserted only when group MN1 is
        ' missing; the other two tables are not checked.
        If Harness.Query("SELECT * FROM dbGROUPS WHERE GROUP_NAME='MN1'").Rows.Count > 0 Then Return
        SqlHelper.ExecuteNonQuery("INSERT INTO dbTABPASS (INICPW, PUESTO) VALUES ('MN1', 1);INSERT INTO dbTABPASS (INICPW, PUESTO) VALUES ('MN2', 1);" &
                                  "INSERT INTO dbTABPUESS (CVEPUESS) VALUES ('MN1');INSERT INTO dbTABPUESS (CVEPUESS) VALUES ('MN2');" &
                                  "INSERT INTO dbGROUPS (GROUP_NAME) VALUES ('MN1');INSERT INTO dbGROUPS (GROUP_NAME) VALUES ('MN2')", CONFIG.CONN_STRING_SIST)
    End Sub

    <Theory>
    <InlineData("&A. Por Usuario", "dbREL_MENU_USER", "USER_ID", "dbTABPASS", "INICPW")>
    <InlineData("&B. Por Puesto", "dbREL_MENU_PUESTO", "PUESTO_ID", "dbTABPUESS", "CVEPUESS")>
    <InlineData("&C. Por Grupo", "dbREL_MENU_GROUP", "GROUP_ID", "dbGROUPS", "GROUP_NAME")>
    Public Sub MenuOptionsAreTickedAndSaved(caption As String, relation As String, column As String, table As String, key As String)
        ' id finds a subject's ID by its key column. saved joins, with ";", the OPCION codes that
        ' the relation table links to that ID, ordered by code.
        Dim id = Function(name As String) Harness.Query("SELECT ID FROM " & table & " WHERE " & key & "=@K", "@K", name).Rows(0)(0)
        Dim saved = Function(name As String) Harness.Rows("SELECT m.OPCION FROM " & relation & " r JOIN dbMENU m ON m.ID=r.MENU_ID WHERE r." & column & "=@ID ORDER BY m.OPCION", "@ID", id(name))
        Harness.Run(
            Sub()
                Dim main As New xPWM100012
                Harness.Open(main)
                ' MN1 is visited twice. The first visit ticks and saves, MN2 saves with nothing
                ' ticked, and the last MN1 visit finds saved rows, so it only checks the ticks.
                For Each subject As String In {"MN1", "MN2", "MN1"}
                    Harness.Click(main, caption)
                    Dim screen As MenuPermisosForm = CType(main.MdiChildren.Single(), MenuPermisosForm)
                    screen.cboSujeto.SelectedValue = id(subject)
                    ' On a first run, saved("MN1") is empty on the first visit, so the ticking
                    ' branch runs. On the second visit it returns "AB;BAA", so the check branch
                    ' runs.
                    If subject = "MN1" AndAlso saved("MN1") <> "" Then
                        ' Reopened: exactly what was saved is ticked.
                        Assert.Equal({"AB - B. Sistemas", "BAA - A. Sincronizar Book Usuarios"}, screen.clbMenu.CheckedItems.Cast(Of String))
                    Else
                        For i As Integer = 0 To screen.clbMenu.Items.Count - 1
                            ' Each item starts with its option code before a space, e.g. "AB - B.
                            ' Sistemas" gives "AB". Only AB and BAA are ticked, and only for MN1.
                            screen.clbMenu.SetItemChecked(i, subject = "MN1" AndAlso {"AB", "BAA"}.Contains(screen.clbMenu.Items(i).ToString.Split(" "c)(0)))
                        Next
                        screen.btnGuardar.PerformClick()
                    End If
                    screen.Close()
                    Application.DoEvents()
                Next
            End Sub)
        ' Checked after the UI thread ends: MN1 holds exactly AB and BAA, and MN2 holds nothing.
        Assert.Equal("AB;BAA", saved("MN1"))
        Assert.Equal("", saved("MN2"))
    End Sub
End Class
