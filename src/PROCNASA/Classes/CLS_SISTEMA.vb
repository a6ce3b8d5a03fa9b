Imports LORVAVEX.PROCNASA.DataAccess

Namespace PROCNASA.Classes
    ''' <summary>The catalogue of systems (dbSISTEMAS).</summary>
    Public Class CLS_SISTEMA
        Public Shared Function GetAllSistemas_() As DataTable
            Return SqlHelper.ExecuteDatatable("SELECT ID, CVESIS99, DESSIS99 FROM dbSISTEMAS ORDER BY CVESIS99", CONFIG.CONN_STRING_PASS)
        End Function

        ''' <summary>The ID of the system with this key, or 0 when there is none.</summary>
        Public Shared Function GetSistemaId_(ByVal clave As String) As Integer
            Return CInt(SqlHelper.ExecuteScalar("SELECT ID FROM dbSISTEMAS WHERE CVESIS99=@CLAVE", CONFIG.CONN_STRING_PASS, "@CLAVE", clave))
        End Function

        Public Shared Sub Insert_(ByVal clave As String, ByVal descripcion As String)
            SqlHelper.ExecuteNonQuery("INSERT INTO dbSISTEMAS (CVESIS99, DESSIS99) VALUES (@CLAVE, @DESCRIPCION)", CONFIG.CONN_STRING_PASS, "@CLAVE", clave, "@DESCRIPCION", descripcion)
        End Sub

        Public Shared Sub Update_(ByVal id As Integer, ByVal clave As String, ByVal descripcion As String)
            SqlHelper.ExecuteNonQuery("UPDATE dbSISTEMAS SET CVESIS99=@CLAVE, DESSIS99=@DESCRIPCION WHERE ID=@ID", CONFIG.CONN_STRING_PASS, "@CLAVE", clave, "@DESCRIPCION", descripcion, "@ID", id)
        End Sub
    End Class
End Namespace
