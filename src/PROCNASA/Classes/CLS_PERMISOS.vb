Imports LORVAVEX.PROCNASA.DataAccess

Namespace PROCNASA.Classes
    ''' <summary>
    ''' The permissions of one system (dbPERMISOS), each marked ASIGNADO = 1 when the user, group
    ''' or position holds it. Saving replaces what the holder had in that system only.
    ''' </summary>
    <Serializable()>
    Public Class CLS_PERMISOS
        Public Property SistemaId As Integer
        ' Columns ID, CLAVE, DESCRIPCION, ASIGNADO; empty for a holder not yet read.
        Public Property Permisos As New DataTable

        Private Shared Function Load(ByVal relacion As String, ByVal columna As String, ByVal sistemaId As Integer, ByVal ownerId As Integer) As CLS_PERMISOS
            Dim result As New CLS_PERMISOS With {.SistemaId = sistemaId}
            result.Permisos = SqlHelper.ExecuteDatatable(String.Format("SELECT p.ID, p.CLAVE, p.DESCRIPCION, CASE WHEN r.PERMISO_ID IS NULL THEN 0 ELSE 1 END AS ASIGNADO " &
                "FROM dbPERMISOS p LEFT JOIN {0} r ON r.PERMISO_ID=p.ID AND r.{1}=@OWNER WHERE p.SISTEMA_ID=@SISTEMA ORDER BY p.CLAVE", relacion, columna),
                CONFIG.CONN_STRING_PASS, "@OWNER", ownerId, "@SISTEMA", sistemaId)
            Return result
        End Function

        Private Function SaveTo(ByVal relacion As String, ByVal columna As String, ByVal ownerId As Integer) As Integer
            SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE {1}=@OWNER AND PERMISO_ID IN (SELECT ID FROM dbPERMISOS WHERE SISTEMA_ID=@SISTEMA)", relacion, columna),
                CONFIG.CONN_STRING_PASS, "@OWNER", ownerId, "@SISTEMA", SistemaId)
            For Each dr As DataRow In Permisos.Rows
                If CInt(dr("ASIGNADO")) = 1 Then
                    SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO {0} (PERMISO_ID, {1}) VALUES (@PERMISO, @OWNER)", relacion, columna),
                        CONFIG.CONN_STRING_PASS, "@PERMISO", dr("ID"), "@OWNER", ownerId)
                End If
            Next
            Return 1
        End Function

        Public Shared Function GetPermisosByUserAndSystem_(ByVal sistemaId As Integer, ByVal userId As Integer) As CLS_PERMISOS
            Return Load("dbREL_PERMISO_USER", "USER_ID", sistemaId, userId)
        End Function

        Public Shared Function GetPermisosByGroupAndSystem_(ByVal sistemaId As Integer, ByVal groupId As Integer) As CLS_PERMISOS
            Return Load("dbREL_PERMISO_GROUP", "GROUP_ID", sistemaId, groupId)
        End Function

        Public Shared Function GetPermisosByPuestoAndSystem_(ByVal sistemaId As Integer, ByVal puestoId As Integer) As CLS_PERMISOS
            Return Load("dbREL_PERMISO_PUESTO", "PUESTO_ID", sistemaId, puestoId)
        End Function

        Public Function Save(ByVal userId As Integer) As Integer
            Return SaveTo("dbREL_PERMISO_USER", "USER_ID", userId)
        End Function

        Public Function SetPermGroup_(ByVal groupId As Integer) As Integer
            Return SaveTo("dbREL_PERMISO_GROUP", "GROUP_ID", groupId)
        End Function

        Public Function SetPermisosPuesto_(ByVal puestoId As Integer) As Integer
            Return SaveTo("dbREL_PERMISO_PUESTO", "PUESTO_ID", puestoId)
        End Function

        Public Sub DeleteByUser(ByVal userId As Integer)
            SqlHelper.ExecuteNonQuery("DELETE FROM dbREL_PERMISO_USER WHERE USER_ID=@USER_ID", CONFIG.CONN_STRING_PASS, "@USER_ID", userId)
        End Sub

        ' The catalogue of permissions of one system (PC150010).
        Public Shared Function GetPermisosBySystem_(ByVal sistemaId As Integer) As DataTable
            Return SqlHelper.ExecuteDatatable("SELECT ID, CLAVE, DESCRIPCION FROM dbPERMISOS WHERE SISTEMA_ID=@SISTEMA ORDER BY CLAVE", CONFIG.CONN_STRING_PASS, "@SISTEMA", sistemaId)
        End Function

        Public Shared Sub Insert_(ByVal sistemaId As Integer, ByVal clave As String, ByVal descripcion As String)
            SqlHelper.ExecuteNonQuery("INSERT INTO dbPERMISOS (SISTEMA_ID, CLAVE, DESCRIPCION) VALUES (@SISTEMA, @CLAVE, @DESCRIPCION)", CONFIG.CONN_STRING_PASS, "@SISTEMA", sistemaId, "@CLAVE", clave, "@DESCRIPCION", descripcion)
        End Sub

        Public Shared Sub Update_(ByVal id As Integer, ByVal clave As String, ByVal descripcion As String)
            SqlHelper.ExecuteNonQuery("UPDATE dbPERMISOS SET CLAVE=@CLAVE, DESCRIPCION=@DESCRIPCION WHERE ID=@ID", CONFIG.CONN_STRING_PASS, "@CLAVE", clave, "@DESCRIPCION", descripcion, "@ID", id)
        End Sub
    End Class
End Namespace
