Imports LORVAVEX.PROCNASA.Classes
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.CONFIG
Namespace DORVOVIK_NET
''' <summary>
''' Serializable user record stored in dbTABPASS. Insert, Update and Delete build SQL text directly,
''' keep the user's row in dbREL_GROUP_USER in step, copy the row into the "TabPass_Sistema" book
''' when that book exists, and then save or delete permissions through m_PERMISOS.
''' </summary>
<Serializable()>
Public Class CLS_USUARIO
    Inherits LORVAVEX.PROCNASA.Classes.CLS_USUARIO

    ''' <summary>
    ''' Book name passed to GetBook on every write. When the returned book has Id 0 or less, the
    ''' book step is skipped and only the database tables change.
    ''' </summary>
    Private bookName As String = "TabPass_Sistema"

    Public Sub New()
        MyBase.New()
        ' Starts at 0 so a user written before a boss is assigned sends IDJEFE=0. GetUsuario_ also
        ' leaves it at 0 when the IDJEFE column is NULL.
        m_IdJefe = 0
    End Sub

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' SQL string literal. For
    ''' example, a'b becomes a''b. Every text value in this class's SQL goes through here.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Returns the new user ID, or 0 when the insert yields no ID or any step throws, because
    ''' Nothing converts to 0 for Integer. Group link, book copy and permissions all depend on that
    ''' ID, so they run only after it is known.
    ''' </summary>
    Public Overrides Function Insert() As Integer
        Dim TabNoPass As Integer

        Dim dta As New DataTable
        Dim sql As String
        Dim data As New CLS_DATA(CONN_STRING_PASS)

        Try

            ' INSERT and SELECT @@IDENTITY run in one batch, and ExecuteScalar returns the
            ' identity the insert produced. The times are formatted HH:mm:ss, so only the time of
            ' day is stored. The password is written in the form produced by Codifica_, and
            ' GetUsuario_ reverses it with Decodifica_.
            TabNoPass = SqlHelper.ExecuteScalar("BEGIN TRAN;" & vbCrLf & _
            "INSERT INTO dbTABPASS " & _
                    "(INICPW,NOMBREPW,LOGIN,PASET,EMAIL,PUESTO,NIVEL,DIAINI,DIAFIN,DIAS,HORAINI,HORAFIN,CODIGO,IDJEFE,USAR_EMAIL) " & _
                    "VALUES ('" & SqlText(m_INICIALES) & "','" & SqlText(m_NOMBRE) & "','" & SqlText(m_LOGIN) & "','" & _
                    SqlText(LORVAVEX.PROCNASA.Funciones.Codifica_(m_PASS)) & "','" & SqlText(m_EMAIL) & "'," & _
                    m_PUESTO.ToString & "," & m_NIVEL.ToString & "," & _
                    m_DIAINI.ToString & "," & m_DIAFIN.ToString & ",'" & _
                    SqlText(m_DIAS) & "','" & Format(m_HORAINI, "HH:mm:ss") & "','" & _
                    Format(m_HORAFIN, "HH:mm:ss") & "','" & _
                    SqlText(m_CODIGO) & "'," & m_IdJefe & "," & m_UseEmail & ");" & _
            "SELECT @@IDENTITY As 'Identity'" & _
            ";COMMIT TRAN;", CONN_STRING_PASS)

            ' A positive ID means the row exists. The delete-then-insert keeps exactly one group
            ' row per user, with STATUS 0 and the current gUsuario.ID as creator.
            If TabNoPass > 0 Then
                SqlHelper.ExecuteNonQuery("BEGIN TRAN;DELETE dbREL_GROUP_USER where USER_ID=" & TabNoPass & _
                ";INSERT INTO dbRel_GROUP_USER (GROUP_ID,USER_ID,STATUS,CREATE_DATE,CREATE_USER) VALUES (" & GroupId & "," & TabNoPass & ",0,getDate(),'" & gUsuario.ID & "');" & _
                "COMMIT TRAN;", CONN_STRING_PASS)
            End If

            '******************** BOOKS *****************************************************
            Dim bookObj As LORVAVEX.CONSOFT.CoreFoundation.eBook.EntityObjects.CLS_BookInfo = New LORVAVEX.CONSOFT.CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook(bookName)
            '***Inserta en el libro de TabPass.
            If bookObj.Id > 0 And TabNoPass > 0 Then
                ' Reads back the row just inserted by its new ID, so the book receives the stored
                ' values, including the encoded password.
                sql = String.Format("select * from dbTabPass where id={0};", TabNoPass)
                data.SetDataAdapter_(sql)
                data.DataAdapter.Fill(dta)
                LORVAVEX.CONSOFT.CoreFoundation.eBook.ModFunciones.insertTabPassBook(dta, bookObj.HeaderTableName, bookObj.Id)
            End If
            '***********************************************************************************


            If TabNoPass > 0 Then
                ' Permissions are keyed by the new ID, so they must be saved after the identity is
                ' known.
                m_PERMISOS.Save(TabNoPass)
            End If

            Return TabNoPass
        Catch ex As Exception
            MessageBox.Show(String.Format("Error 102:{0}", ex.Message))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Matches the row by INICPW rather than ID, so the initials act as the key and cannot be
    ''' changed through this method. The group link is rewritten only when at least one row matched.
    ''' The book copy runs whenever the book exists, even if no row matched.
    ''' </summary>
    Public Overrides Function Update() As Integer
        Dim retVal As Integer

        Dim dta As New DataTable
        Dim sql As String
        Dim data As New CLS_DATA(CONN_STRING_PASS)

        Try
            retVal = SqlHelper.ExecuteNonQuery("UPDATE dbTABPASS SET " & _
                                      "NOMBREPW='" & SqlText(m_NOMBRE) & "'," & _
                                      "LOGIN='" & SqlText(m_LOGIN) & "'," & _
                                      "PASET='" & SqlText(LORVAVEX.PROCNASA.Funciones.Codifica_(m_PASS)) & "'," & _
                                      "EMAIL='" & SqlText(m_EMAIL) & "'," & _
                                      "PUESTO=" & m_PUESTO.ToString & "," & _
                                      "NIVEL=" & m_NIVEL.ToString & "," & _
                                      "DIAINI=" & m_DIAINI.ToString & "," & _
                                      "DIAFIN=" & m_DIAFIN.ToString & "," & _
                                      "DIAS='" & SqlText(m_DIAS) & "'," & _
                                      "HORAINI='" & Format(m_HORAINI, "HH:mm:ss") & "'," & _
                                      "HORAFIN='" & Format(m_HORAFIN, "HH:mm:ss") & "'," & _
                                      "CODIGO='" & SqlText(m_CODIGO) & "'," & _
                                      "IDJEFE=" & m_IdJefe & ", " & _
                                      "USAR_EMAIL=" & m_UseEmail & "  " & _
                                      "WHERE INICPW='" & SqlText(m_INICIALES) & "';", CONN_STRING_PASS)

            If retVal > 0 Then
                ' Uses MyBase.Id for the group row, while the UPDATE itself was keyed by initials.
                ' Both must refer to the same user.
                SqlHelper.ExecuteNonQuery("BEGIN TRAN;DELETE dbREL_GROUP_USER where USER_ID=" & MyBase.Id & _
                ";INSERT INTO dbRel_GROUP_USER (GROUP_ID,USER_ID,STATUS,CREATE_DATE,CREATE_USER) VALUES (" & _
                GroupId & "," & MyBase.Id & _
                ",0,getDate(),'" & gUsuario.ID & "');" & _
                "COMMIT TRAN;", CONN_STRING_PASS)
            End If

            ' ****************** BOOKS *****************************************************
            Dim bookObj As LORVAVEX.CONSOFT.CoreFoundation.eBook.EntityObjects.CLS_BookInfo = New LORVAVEX.CONSOFT.CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook(bookName)
            '***Actualiza en el libro de TabPass.
            If bookObj.Id > 0 Then
                ' Selects the book source row by initials, the same key the UPDATE used.
                sql = String.Format("select * from dbTabPass where INICPW='{0}';", SqlText(m_INICIALES))
                data.SetDataAdapter_(sql)
                data.DataAdapter.Fill(dta)
                LORVAVEX.CONSOFT.CoreFoundation.eBook.ModFunciones.updateTabPassBook(dta, bookObj.HeaderTableName, bookObj.Id)
            End If
            '******************************************************************************

            retVal = m_PERMISOS.Save(m_ID)
            ' Returns the permissions save result, not the UPDATE row count. Returns 0 through
            ' Nothing on any exception.
            Return retVal
        Catch ex As Exception
            MessageBox.Show(String.Format("Error en CLS_USUARIO.Update:{0}", ex.Message))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the given query and maps its first row only. It returns Nothing when the query finds no
    ''' rows or when any step throws, because the result was set to Nothing first. Extra rows, such
    ''' as one user with several group rows, are ignored.
    ''' </summary>
    Private Shared Function GetUsuario_(ByVal sql As String) As CLS_USUARIO

        Dim USR As New CLS_USUARIO
        Dim dr As DataRow
        Dim dta As DataTable

        GetUsuario_ = Nothing

        Try
            dta = SqlHelper.ExecuteDatatable(sql, CONN_STRING_PASS)

            If dta Is Nothing OrElse dta.Rows.Count <= 0 Then
                Return Nothing
            End If

            dr = dta.Rows(0)

            USR.Id = dr.Item("ID")
            USR.m_INICIALES = dr.Item("INICPW")
            USR.m_NOMBRE = dr.Item("NOMBREPW")
            USR.m_LOGIN = dr.Item("LOGIN")
            USR.m_PASS = LORVAVEX.PROCNASA.Funciones.Decodifica_(dr.Item("PASET"))
            ' EMAIL and CODIGO may be NULL and become empty strings. The other mapped columns are
            ' read without a NULL check.
            USR.m_EMAIL = IIf(IsDBNull(dr.Item("EMAIL")), "", dr.Item("EMAIL"))
            USR.m_CODIGO = IIf(IsDBNull(dr.Item("CODIGO")), "", dr.Item("CODIGO"))
            USR.m_PUESTO = dr.Item("PUESTO")
            If Not IsDBNull(dr.Item("IDJEFE")) Then USR.m_IdJefe = dr.Item("IDJEFE")
            USR.m_NIVEL = dr.Item("NIVEL")
            USR.m_DIAINI = dr.Item("DIAINI")
            USR.m_DIAFIN = dr.Item("DIAFIN")
            USR.m_HORAINI = dr.Item("HORAINI")
            USR.m_HORAFIN = dr.Item("HORAFIN")
            USR.m_DIAS = dr.Item("DIAS")
            ' A blank USAR_EMAIL maps to 0; otherwise the trimmed text is assigned.
            USR.m_UseEmail = IIf(dr.Item("USAR_EMAIL").ToString.Trim.Length = 0, 0, dr.Item("USAR_EMAIL").ToString.Trim)
            ' GROUP_ID is NULL when the outer join found no group row, and the user then falls
            ' back to group 1.
            USR.m_GroupId = IIf(IsDBNull(dr.Item("GROUP_ID")), 1, dr.Item("GROUP_ID"))
            USR.m_GroupCode = dr.Item("GROUP_NAME").ToString.Trim
            USR.m_PositionCode = dr.Item("CVEPUESS").ToString.Trim


            ' DIAS is positional: character 1 is Monday through character 7 is Sunday, and any
            ' non-blank character enables that day. For example, "X X    " enables Monday and
            ' Wednesday. Mid returns "" past the end, so a short string leaves the later days
            ' False.
            USR.m_LUNES = IIf(Trim(Mid(USR.m_DIAS, 1, 1)) = "", False, True)
            USR.m_MARTES = IIf(Trim(Mid(USR.m_DIAS, 2, 1)) = "", False, True)
            USR.m_MIERCOLES = IIf(Trim(Mid(USR.m_DIAS, 3, 1)) = "", False, True)
            USR.m_JUEVES = IIf(Trim(Mid(USR.m_DIAS, 4, 1)) = "", False, True)
            USR.m_VIERNES = IIf(Trim(Mid(USR.m_DIAS, 5, 1)) = "", False, True)
            USR.m_SABADO = IIf(Trim(Mid(USR.m_DIAS, 6, 1)) = "", False, True)
            USR.m_DOMINGO = IIf(Trim(Mid(USR.m_DIAS, 7, 1)) = "", False, True)

            ' Finds the system whose CVESIS99 equals CLAVE_SISTEMA and loads this user's
            ' permissions for that system's ID. If no system matches, m_PERMISOS keeps the value
            ' built by the constructor.
            dta = CLS_SISTEMA.GetAllSistemas_()

            If Not dta Is Nothing Then
                For Each dr In dta.Rows
                    If dr.Item("CVESIS99") = CLAVE_SISTEMA Then
                        USR.m_PERMISOS = CLS_PERMISOS.GetPermisosByUserAndSystem_(dr.Item("ID"), USR.Id)
                        Exit For
                    End If
                Next
            End If

            Return USR

        Catch ex As Exception
            MessageBox.Show("GetUsuario_: " & ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Function

    Public Shared Function GetUsuarioByIniciales_(ByVal cINICIALES As String) As CLS_USUARIO

        GetUsuarioByIniciales_ = Nothing

        Try
            ' The INNER JOIN to dbTABPUESS drops users whose PUESTO has no matching position row,
            ' so such users come back as Nothing. The outer joins keep users without a group row.
            GetUsuarioByIniciales_ = GetUsuario_("SELECT a.*,b.GROUP_ID,c.CVEPUESS,d.GROUP_NAME FROM dbTABPASS a FULL OUTER JOIN dbREL_GROUP_USER b ON a.id=b.user_id INNER JOIN dbTABPUESS c ON a.puesto=c.id LEFT OUTER JOIN dbGROUPS d ON b.GROUP_ID=d.id WHERE  a.INICPW='" & SqlText(cINICIALES) & "';")
        Catch ex As Exception
            MessageBox.Show("Error en CLS_USUARIO.GetUsuarioByIniciales_: " & ex.Message)
        End Try

    End Function

    Public Shared Function GetUsuarioByLogin_(ByVal cLOGIN As String) As CLS_USUARIO

        GetUsuarioByLogin_ = Nothing

        Try

            ' Same query and mapping as GetUsuarioByIniciales_, filtered on LOGIN.
            GetUsuarioByLogin_ = GetUsuario_("SELECT a.*,b.GROUP_ID,c.CVEPUESS,d.GROUP_NAME " & _
                                             "FROM dbTABPASS a FULL OUTER JOIN dbREL_GROUP_USER b " & _
                                             "ON a.id=b.user_id INNER JOIN dbTABPUESS c " & _
                                             "ON a.puesto=c.id LEFT OUTER JOIN dbGROUPS d ON b.GROUP_ID=d.id " & _
                                             "WHERE a.LOGIN='" & SqlText(cLOGIN) & "';")
        Catch ex As Exception
            MessageBox.Show("Error en CLS_USUARIO.GetUsuarioByLogin_: " & ex.Message)
        End Try

    End Function
    Public Shared Function GetUsuarioById_(ByVal Id As Integer) As CLS_USUARIO

        GetUsuarioById_ = Nothing

        Try

            ' Same query filtered on the numeric ID. The value is concatenated as a number, so no
            ' quoting is needed.
            GetUsuarioById_ = GetUsuario_("SELECT a.*,b.GROUP_ID,c.CVEPUESS,d.GROUP_NAME " & _
                                             "FROM dbTABPASS a FULL OUTER JOIN dbREL_GROUP_USER b " & _
                                             "ON a.id=b.user_id INNER JOIN dbTABPUESS c " & _
                                             "ON a.puesto=c.id LEFT OUTER JOIN dbGROUPS d ON b.GROUP_ID=d.id " & _
                                             "WHERE a.id=" & Id & ";")
        Catch ex As Exception
            MessageBox.Show(String.Format("Error en CLS_USUARIO.GetUsuarioById_: {0}", ex.Message))
        End Try

    End Function

    ''' <summary>
    ''' The batch is built first, but the book step runs before it executes because it reads the
    ''' dbTabPass row the batch removes. Permissions are deleted last. On an exception no value is
    ''' returned, so the caller gets 0.
    ''' </summary>
    Public Overrides Function Delete() As Integer
        Dim sql As String
        Dim data As New CLS_DATA(CONN_STRING_PASS)
        Dim dta As New DataTable

        Try
            Dim sqlstr As String
            sqlstr = "BEGIN TRAN;" & _
                     "DELETE FROM dbTABPASS WHERE ID=" & m_ID.ToString & ";" & _
                     "DELETE FROM dbREL_GROUP_USER where USER_ID=" & m_ID.ToString & ";" & _
                     "COMMIT TRAN;"

            '******************* BOOKS ****************************************

            Dim bookObj As LORVAVEX.CONSOFT.CoreFoundation.eBook.EntityObjects.CLS_BookInfo = New LORVAVEX.CONSOFT.CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook(bookName)

            If bookObj.Id > 0 Then
                '***Elimina en el libro de TabPass.
                sql = "select * from dbTabPass where id=" & m_ID.ToString & ";"
                data.SetDataAdapter_(sql)
                data.DataAdapter.Fill(dta)
                LORVAVEX.CONSOFT.CoreFoundation.eBook.ModFunciones.DeleteTabPassBook(dta, bookObj.HeaderTableName)
            End If
            '****************************************************************************


            Dim retVal As Integer = SqlHelper.ExecuteNonQuery(sqlstr, CONN_STRING_PASS)
            ' Runs even when the batch deleted no rows.
            m_PERMISOS.DeleteByUser(m_ID)

            Return retVal
        Catch ex As Exception
            MessageBox.Show(String.Format("Error en CLS_USUARIO.Delete: {0}", ex.Message), "Aviso")
        End Try

    End Function

    ''' <summary>
    ''' Copies every dbTabPass row to the book in one updateTabPassBook call. It does nothing when
    ''' the book is not found.
    ''' </summary>
    Public Sub UpdateAllUsersToBook()
        Dim dta As New DataTable
        Dim sql As String
        Dim data As New CLS_DATA(CONN_STRING_PASS)

        Try
            Dim bookObj As LORVAVEX.CONSOFT.CoreFoundation.eBook.EntityObjects.CLS_BookInfo = New LORVAVEX.CONSOFT.CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook(bookName)
            If bookObj.Id > 0 Then
                sql = "select * from dbTabPass;"
                data.SetDataAdapter_(sql)
                data.DataAdapter.Fill(dta)
                LORVAVEX.CONSOFT.CoreFoundation.eBook.ModFunciones.updateTabPassBook(dta, bookObj.HeaderTableName, bookObj.Id)
            End If
        Catch ex As Exception
            MessageBox.Show("Error en UpdateAllUsersToBook: " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
