Namespace DORVOVIK_NET
Module MOD_GLOBAL
    Public gSISTEMA As String = "DORVOVIK"
End Module


Module PF100010

#Region "BD"      'PF100010

    ''' <summary>
    ''' Parses two fixed date-time literals that share the same date portion and shows the seconds
    ''' between them, which is 3660. The usr argument is not used.
    ''' </summary>
    Public Function ActualizaPublecom_(ByVal usr As CLS_USUARIO) As Integer


        Try
            Dim dFHA1 As Date
            Dim dFHA2 As Date


            dFHA1 = "09/05/2005 15:45:15"
            dFHA2 = "09/05/2005 16:46:15"

            Dim lgb As Long
            lgb = DateDiff(DateInterval.Second, dFHA1, dFHA2)

            MessageBox.Show("SEGUNDOS: " & lgb.ToString)

        Catch ex As Exception
            MessageBox.Show("ERROR")

        End Try
    End Function
#End Region

End Module
End Namespace
