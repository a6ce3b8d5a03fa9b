' Persists user groups and job positions to the database and keeps a separate book table and the
' permission links in step with each change. Each class saves its own row with SQL built from its
' fields. Then, if its book is found by name, it rereads the saved row and passes it to the book
' routines, and finally refreshes permissions for the row's ID. The shared loaders turn the first
' matching row back into an object, filling gaps with defaults and unpacking the seven-character
' DIAS string into one flag per weekday. Errors are shown in a message box and reported as 0 or
' Nothing, except in Delete, which catches nothing.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace DORVOVIK_NET

    ''' <summary>
    ''' Group entity whose insert, update and delete also reach the group book and the group's
    ''' permissions. Update, delete and lookup find the row by GROUP_NAME (Clave), while insert
    ''' returns and uses the new ID.
    ''' </summary>
    <Serializable()> _
    Public Class CLS_GROUP
        Inherits LORVAVEX.PROCNASA.Classes.CLS_GROUP

        ''' <summary>
        ''' Name used to find the book that mirrors dbGROUPS. Every book step runs only when the
        ''' lookup yields an Id above 0, so an unknown name skips the mirroring while the database
        ''' write still happens.
        ''' </summary>
        Private bookName As String = "Groups_Sistema"

        ''' <summary>
        ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. it's
        ''' becomes it''s. Values placed in the SQL without quotes, such as the numbers and the
        ''' formatted times, do not pass through it.
        ''' </summary>
        Private Shared Function EscapeSql(ByVal value As String) As String
            Return Replace(value, "'", "''")
        End Function

        ''' <summary>
        ''' Returns the new row's ID, or 0 when anything fails, because Return Nothing in an Integer
        ''' function yields 0. If the failure came from the book or permission step, the row is
        ''' already saved by then.
        ''' </summary>
        Public Overrides Function Insert() As Integer
            Dim newId As Integer, bookId As Integer
            Dim dtGroup As New DataTable
            Dim cSql As String
            Dim clsData As New CLS_DATA(LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS)

            Try

                ' The batch inserts the row and then selects @@IDENTITY. ExecuteScalar returns
                ' that first column, so newId holds the new ID. STATUS and CREATE_USER are always
                ' written as 0.
                newId = CInt(SqlHelper.ExecuteScalar("INSERT INTO dbGROUPS (GROUP_NAME,GROUP_DESCRIPTION,STATUS,NIVEL,DIAINI,DIAFIN,DIAS,HORAINI,HORAFIN,CREATE_DATE,CREATE_USER) VALUES " & _
                                                     "('" & EscapeSql(Clave) & "','" & EscapeSql(Descripcion) & "',0," & m_NIVEL.ToString & "," & m_DIAINI.ToString & "," & m_DIAFIN.ToString & ",'" & EscapeSql(m_DIAS) & "','" & Format(m_HORAINI, "HH:mm:ss") & "','" & Format(m_HORAFIN, "HH:mm:ss") & "',getDate(),0);" & _
                                                     "SELECT @@IDENTITY As 'Identity'", LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS))

                Dim clsBook As New CONSOFT.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
                ' Insert fetches only the book's Id and builds the header table name as dbENC plus
                ' that Id, e.g. Id 7 gives dbENC7. Update and UpdateAllGroupsToBook take
                ' HeaderTableName from the book info instead.
                bookId = clsBook.GetId(bookName)
                If bookId > 0 And newId > 0 Then
                    ' The row is read back by its new ID rather than built from the fields, so the
                    ' book receives columns the server filled in, such as CREATE_DATE from
                    ' getDate().
                    cSql = "select * from dbGroups where id=" & newId & ";"
                    clsData.SetDataAdapter_(cSql)
                    clsData.DataAdapter.Fill(dtGroup)
                    CONSOFT.CoreFoundation.eBook.ModFunciones.insertGroupsBook(dtGroup, "dbENC" & bookId, bookId)
                End If

                ' Permissions are set only after the book step, and only if no exception came
                ' first. An ID of 0 skips the book step but still reaches this call.
                m_PERMISOS.SetPermGroup_(newId)

                Return newId
            Catch ex As Exception
                MessageBox.Show("Error en CLS_GROUP.Insert: " & ex.Message)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the number of rows the UPDATE changed, which is 0 if no row has this GROUP_NAME
        ''' or if an error is caught. GROUP_NAME is the match key and is never written here, so a
        ''' changed Clave cannot be saved through this method.
        ''' </summary>
        Public Overrides Function Update() As Integer
            Dim rowsUpdated As Integer
            Dim dtGroup As New DataTable
            Dim cSql As String
            Dim clsData As New CLS_DATA(LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS)

            Try

                rowsUpdated = SqlHelper.ExecuteNonQuery("UPDATE dbGROUPS SET GROUP_DESCRIPTION='" & EscapeSql(Descripcion) & "',NIVEL=" & m_NIVEL.ToString & ",DIAINI=" & m_DIAINI.ToString & ",DIAFIN=" & m_DIAFIN.ToString & ",DIAS='" & EscapeSql(m_DIAS) & "',HORAINI='" & Format(m_HORAINI, "HH:mm:ss") & "',HORAFIN='" & Format(m_HORAFIN, "HH:mm:ss") & "' " & _
                                                      " WHERE GROUP_NAME='" & EscapeSql(Clave) & "';", LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS)

                Dim clsBook As New CONSOFT.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
                Dim modBook As CONSOFT.CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo = clsBook.GetBook(bookName)
                If modBook.Id > 0 Then
                    ' The book is refreshed from the row just saved, found again by name, with the
                    ' header table and Id taken from the book info.
                    cSql = "select * from dbGroups where group_name='" & EscapeSql(Clave) & "';"
                    clsData.SetDataAdapter_(cSql)
                    clsData.DataAdapter.Fill(dtGroup)
                    CONSOFT.CoreFoundation.eBook.ModFunciones.updateGroupsBook(dtGroup, modBook.HeaderTableName, modBook.Id)
                End If

                ' Permissions use the object's current ID, which nothing here checks against the
                ' row matched by GROUP_NAME. For an object loaded through GetGroupByCode the two
                ' agree.
                m_PERMISOS.SetPermGroup_(ID)

                Return rowsUpdated
            Catch ex As Exception
                MessageBox.Show("Error en CLS_GROUP.Update: " & ex.Message)
                Return Nothing
            End Try

        End Function

        Public Overrides Function Delete(ByVal Code As String) As Integer
            ' The group leaves its book and its permissions with it.
            Dim modBook As CONSOFT.CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo = New CONSOFT.CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook(bookName)
            ' Both the book lookup and the permission subquery find the group through its dbGROUPS
            ' row, so they must run before the final DELETE removes it. A failure at any step
            ' propagates and leaves the earlier steps done.
            If modBook.Id > 0 Then
                CONSOFT.CoreFoundation.eBook.ModFunciones.DeleteGroupsBook(SqlHelper.ExecuteDatatable("SELECT ID FROM dbGROUPS WHERE GROUP_NAME=@CODE", LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS, "@CODE", Code), modBook.HeaderTableName)
            End If
            SqlHelper.ExecuteNonQuery("DELETE FROM dbREL_PERMISO_GROUP WHERE GROUP_ID IN (SELECT ID FROM dbGROUPS WHERE GROUP_NAME=@CODE)", LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS, "@CODE", Code)
            ' Returns the count of dbGroups rows removed, 0 when no row has this name.
            Return SqlHelper.ExecuteNonQuery(String.Format("Delete dbGroups where GROUP_NAME = '{0}'", EscapeSql(Code)), LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS)
        End Function

        ''' <summary>
        ''' Returns Nothing when no row matches or the query fails.
        ''' </summary>
        Public Shared Function GetGroupByCode(ByVal cCLAVE As String) As CLS_GROUP
            Return GetGroup_("SELECT * FROM dbGROUPS WHERE GROUP_NAME='" & EscapeSql(cCLAVE) & "';")
        End Function

        ''' <summary>
        ''' Builds a group from the first row of any query's result. Assigning Nothing to the
        ''' function name makes every path that does not reach Return datos return Nothing,
        ''' including an empty result and a caught error.
        ''' </summary>
        Private Shared Function GetGroup_(ByVal sql As String) As CLS_GROUP

            Dim datos As CLS_GROUP = New CLS_GROUP
            GetGroup_ = Nothing

            Try
                Dim dt As DataTable = SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        Dim dr As DataRow = dt.Rows(0)
                        datos.ID = CInt(dr("ID"))
                        datos.Clave = dr("GROUP_NAME")
                        datos.Descripcion = dr("GROUP_DESCRIPTION")


                        ' Null columns fall back to level 99, days 1 to 31, and midnight for both
                        ' times.
                        datos.m_NIVEL = CInt(IIf(IsDBNull(dr("NIVEL")), 99, dr("NIVEL")))
                        datos.m_DIAINI = CInt(IIf(IsDBNull(dr("DIAINI")), 1, dr("DIAINI")))
                        datos.m_DIAFIN = CInt(IIf(IsDBNull(dr("DIAFIN")), 31, dr("DIAFIN")))
                        datos.m_HORAINI = CDate(IIf(IsDBNull(dr("HORAINI")), "00:00:00", dr("HORAINI")))
                        datos.m_HORAFIN = CDate(IIf(IsDBNull(dr("HORAFIN")), "00:00:00", dr("HORAFIN")))
                        ' DIAS holds one character per weekday, Monday first. A missing value
                        ' becomes seven spaces, so every weekday flag below comes out False.
                        datos.m_DIAS = CStr(IIf(IsDBNull(dr("DIAS")), "       ", dr("DIAS")))

                        ' A day is on if its character is not blank after trimming, e.g. DIAS of
                        ' "X X    " sets only Monday and Wednesday. A string shorter than seven
                        ' leaves the missing days False, because Mid returns an empty string past
                        ' the end.
                        datos.m_LUNES = CBool(IIf(Trim(Mid(datos.m_DIAS, 1, 1)) = "", False, True))
                        datos.m_MARTES = CBool(IIf(Trim(Mid(datos.m_DIAS, 2, 1)) = "", False, True))
                        datos.m_MIERCOLES = CBool(IIf(Trim(Mid(datos.m_DIAS, 3, 1)) = "", False, True))
                        datos.m_JUEVES = CBool(IIf(Trim(Mid(datos.m_DIAS, 4, 1)) = "", False, True))
                        datos.m_VIERNES = CBool(IIf(Trim(Mid(datos.m_DIAS, 5, 1)) = "", False, True))
                        datos.m_SABADO = CBool(IIf(Trim(Mid(datos.m_DIAS, 6, 1)) = "", False, True))
                        datos.m_DOMINGO = CBool(IIf(Trim(Mid(datos.m_DIAS, 7, 1)) = "", False, True))

                        Return datos
                    End If
                End If
            Catch ex As Exception
                MessageBox.Show("Error en CLS_GROUP.GetGroup_: " & ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' Pushes every dbGroups row to the book in one call, which brings the whole book back in
        ''' step. It does nothing if the book is not found and only shows a message on error.
        ''' </summary>
        Public Sub UpdateAllGroupsToBook()
            Dim dtGroup As New DataTable
            Dim cSql As String
            Dim clsData As New CLS_DATA(LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS)


            Try
                Dim clsBook As New CONSOFT.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
                Dim modBook As CONSOFT.CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo = clsBook.GetBook(bookName)
                If modBook.Id > 0 Then
                    cSql = "select * from dbGroups;"
                    clsData.SetDataAdapter_(cSql)
                    clsData.DataAdapter.Fill(dtGroup)
                    CONSOFT.CoreFoundation.eBook.ModFunciones.updateGroupsBook(dtGroup, modBook.HeaderTableName, modBook.Id)
                End If

            Catch ex As Exception
                MessageBox.Show("Error en UpdateAllGroupsToBook: " & ex.Message)
            End Try
        End Sub


    End Class

    ''' <summary>
    ''' Position counterpart of the group class, working on dbTABPUESS keyed by CVEPUESS, with the
    ''' same save, book and permission sequence.
    ''' </summary>
    <Serializable()> _
    Public Class CLS_POSITION
        Inherits LORVAVEX.PROCNASA.Classes.CLS_PUESTO

        ''' <summary>
        ''' Name used to find the book that mirrors dbTABPUESS; a lookup Id of 0 or less skips every
        ''' book step.
        ''' </summary>
        Private bookName As String = "TabPuess_Sistema"

        Private Shared Function EscapeSql(ByVal value As String) As String
            Return Replace(value, "'", "''")
        End Function

        ''' <summary>
        ''' Returns the new ID, or 0 on any caught error, even when the row was already inserted.
        ''' </summary>
        Public Overrides Function Insert() As Integer
            Dim newId As Integer
            Dim dtPuesto As New DataTable
            Dim cSql As String
            Dim clsData As New CLS_DATA(LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS)

            Try

                ' Unlike the group insert, this writes no status or creation columns. The INSERT
                ' and SELECT run as one batch, so ExecuteScalar yields the new identity.
                newId = CInt(SqlHelper.ExecuteScalar("INSERT INTO dbTABPUESS (CVEPUESS,DESPUESS,NIVEL,DIAINI,DIAFIN,DIAS,HORAINI,HORAFIN) VALUES ('" & EscapeSql(Clave) & "','" & EscapeSql(Descripcion) & "'," & m_NIVEL.ToString & "," & m_DIAINI.ToString & "," & m_DIAFIN.ToString & ",'" & EscapeSql(m_DIAS) & "','" & Format(m_HORAINI, "HH:mm:ss") & "','" & Format(m_HORAFIN, "HH:mm:ss") & "') SELECT @@IDENTITY As 'Identity'", LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS))

                Dim clsBook As New CONSOFT.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
                Dim modBook As CONSOFT.CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo = clsBook.GetBook(bookName)
                ' Here the header table name comes from the book info, as it does in Update.
                If modBook.Id > 0 And newId > 0 Then
                    cSql = "select * from dbTabPuess where id=" & newId & ";"
                    clsData.SetDataAdapter_(cSql)
                    clsData.DataAdapter.Fill(dtPuesto)
                    CONSOFT.CoreFoundation.eBook.ModFunciones.insertTabPuessBook(dtPuesto, modBook.HeaderTableName, modBook.Id)
                End If

                m_PERMISOS.SetPermisosPuesto_(newId)

                Return newId

            Catch ex As Exception
                MessageBox.Show("Error en CLS_POSITION.Insert: " & ex.Message)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the rows changed, or 0 on error. CVEPUESS is only the match key, so it cannot be
        ''' renamed here.
        ''' </summary>
        Public Overrides Function Update() As Integer
            Dim rowsUpdated As Integer
            Dim dtPuesto As New DataTable
            Dim cSql As String
            Dim clsData As New CLS_DATA(LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS)

            Try

                rowsUpdated = SqlHelper.ExecuteNonQuery("UPDATE dbTABPUESS SET DESPUESS='" & EscapeSql(Descripcion) & "',NIVEL=" & m_NIVEL.ToString & ",DIAINI=" & m_DIAINI.ToString & ",DIAFIN=" & m_DIAFIN.ToString & ",DIAS='" & EscapeSql(m_DIAS) & "',HORAINI='" & Format(m_HORAINI, "HH:mm:ss") & "',HORAFIN='" & Format(m_HORAFIN, "HH:mm:ss") & "' " & _
                                                      " WHERE CVEPUESS='" & EscapeSql(Clave) & "';", LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS)

                Dim clsBook As New CONSOFT.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
                Dim modBook As CONSOFT.CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo = clsBook.GetBook(bookName)
                If modBook.Id > 0 Then
                    cSql = "select * from dbTabPuess where cvepuess='" & EscapeSql(Clave) & "';"
                    clsData.SetDataAdapter_(cSql)
                    clsData.DataAdapter.Fill(dtPuesto)
                    CONSOFT.CoreFoundation.eBook.ModFunciones.updateTabPuessBook(dtPuesto, modBook.HeaderTableName, modBook.Id)
                End If

                ' Uses the object's ID, which is not cross-checked against the CVEPUESS match.
                m_PERMISOS.SetPermisosPuesto_(ID)

                Return rowsUpdated
            Catch ex As Exception
                MessageBox.Show("Error en CLS_POSITION.Update: " & ex.Message)
                Return Nothing
            End Try
        End Function

        Public Shared Function GetPuestoByClave(ByVal cCLAVE As String) As CLS_POSITION
            Return GetPuesto_("SELECT * FROM dbTABPUESS WHERE CVEPUESS='" & EscapeSql(cCLAVE) & "';")
        End Function

        ''' <summary>
        ''' Same pattern as the group loader: first row only, and Nothing for no match or an error.
        ''' </summary>
        Private Shared Function GetPuesto_(ByVal sql As String) As CLS_POSITION

            Dim datos As CLS_POSITION = New CLS_POSITION
            GetPuesto_ = Nothing

            Try
                Dim dt As DataTable = SqlHelper.ExecuteDatatable(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        Dim dr As DataRow = dt.Rows(0)
                        datos.ID = CInt(dr("ID"))
                        datos.Clave = dr("CVEPUESS")
                        datos.Descripcion = dr("DESPUESS")


                        ' Same null defaults and weekday unpacking as the group loader.
                        datos.m_NIVEL = CInt(IIf(IsDBNull(dr("NIVEL")), 99, dr("NIVEL")))
                        datos.m_DIAINI = CInt(IIf(IsDBNull(dr("DIAINI")), 1, dr("DIAINI")))
                        datos.m_DIAFIN = CInt(IIf(IsDBNull(dr("DIAFIN")), 31, dr("DIAFIN")))
                        datos.m_HORAINI = CDate(IIf(IsDBNull(dr("HORAINI")), "00:00:00", dr("HORAINI")))
                        datos.m_HORAFIN = CDate(IIf(IsDBNull(dr("HORAFIN")), "00:00:00", dr("HORAFIN")))
                        datos.m_DIAS = CStr(IIf(IsDBNull(dr("DIAS")), "       ", dr("DIAS")))

                        datos.m_LUNES = CBool(IIf(Trim(Mid(datos.m_DIAS, 1, 1)) = "", False, True))
                        datos.m_MARTES = CBool(IIf(Trim(Mid(datos.m_DIAS, 2, 1)) = "", False, True))
                        datos.m_MIERCOLES = CBool(IIf(Trim(Mid(datos.m_DIAS, 3, 1)) = "", False, True))
                        datos.m_JUEVES = CBool(IIf(Trim(Mid(datos.m_DIAS, 4, 1)) = "", False, True))
                        datos.m_VIERNES = CBool(IIf(Trim(Mid(datos.m_DIAS, 5, 1)) = "", False, True))
                        datos.m_SABADO = CBool(IIf(Trim(Mid(datos.m_DIAS, 6, 1)) = "", False, True))
                        datos.m_DOMINGO = CBool(IIf(Trim(Mid(datos.m_DIAS, 7, 1)) = "", False, True))

                        Return datos
                    End If
                End If
            Catch ex As Exception
                MessageBox.Show(String.Format("Error en CLS_POSITION.GetPuesto_: {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Resends all dbTabPuess rows to the book in one call, and is skipped if the book is not
        ''' found.
        ''' </summary>
        Public Sub UpdateAllPositionsToBook()
            Dim dtPuesto As New DataTable
            Dim cSql As String
            Dim clsData As New CLS_DATA(LORVAVEX.PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS)


            Try
                Dim clsBook As New CONSOFT.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
                Dim modBook As CONSOFT.CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo = clsBook.GetBook(bookName)
                If modBook.Id > 0 Then
                    cSql = "select * from dbTabPuess;"
                    clsData.SetDataAdapter_(cSql)
                    clsData.DataAdapter.Fill(dtPuesto)
                    CONSOFT.CoreFoundation.eBook.ModFunciones.updateTabPuessBook(dtPuesto, modBook.HeaderTableName, modBook.Id)
                End If

            Catch ex As Exception
                MessageBox.Show(String.Format("Error en UpdateAllPositionsToBook: {0}", ex.Message))
            End Try
        End Sub

    End Class


End Namespace
