Imports LORVAVEX.PROCNASA.DataAccess

Namespace PROCNASA.Classes
    ''' <summary>
    ''' The licence as this station keeps it (dbLICENCIAS), and the licence server's check.
    ''' LicenciaValida stands in for the licence server, which cannot be reached from here: it
    ''' always refuses.
    ''' </summary>
    Public Class CLS_LIC_LOCAL
        Public ConnectionString As String
        Private m_ULTIMO_REFRENDO As Date

        ''' <summary>False when this object has no licence row, or when it cannot be read.</summary>
        Public Function ReadLicInfo(ByVal objectId As String) As Boolean
            Try
                Dim dta As DataTable = SqlHelper.ExecuteDatatable("SELECT ULTIMO_REFRENDO FROM dbLICENCIAS WHERE OBJECT_ID=@OBJECT_ID", ConnectionString, "@OBJECT_ID", objectId)
                If dta.Rows.Count = 0 Then Return False
                m_ULTIMO_REFRENDO = CDate(dta.Rows(0)("ULTIMO_REFRENDO"))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Two-month periods since the last renewal: 0 needs no check, 1 and 2 only warn, 3 (six
        ''' months) or more stop the program.
        ''' </summary>
        Public Function ValidateLicInfo() As Integer
            Return CInt(DateDiff(DateInterval.Month, m_ULTIMO_REFRENDO, Today) \ 2)
        End Function

        ''' <summary>Asks the licence server. It cannot be reached from here, so the answer is always 0 (refused).</summary>
        Public Shared Function LicenciaValida(ByVal config As CONFIG, ByVal sistema As String, ByVal codigo As Integer, ByRef conexPct As String, ByRef conexSal As String, ByRef refrendoDict As Integer) As Integer
            Return 0
        End Function
    End Class
End Namespace
