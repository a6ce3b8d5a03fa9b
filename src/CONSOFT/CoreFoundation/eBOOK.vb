Imports LORVAVEX.PROCNASA.DataAccess

Namespace CONSOFT.CoreFoundation.eBOOK.EntityObjects
    ''' <summary>A record book (dbBOOKS): its ID is 0 when no book has the name.</summary>
    Public Class CLS_BookInfo
        Public Property Id As Integer
        ''' <summary>
        ''' Name of the table that CopyToBook and DeleteFromBook write to; it stays Nothing when
        ''' GetBook finds no matching row.
        ''' </summary>
        Public Property HeaderTableName As String
    End Class
End Namespace

Namespace CONSOFT.CoreFoundation.eBOOK.BusinessLayer
    Public Class CLS_Book
        Public Function GetBook(ByVal bookName As String) As EntityObjects.CLS_BookInfo
            Dim book As New EntityObjects.CLS_BookInfo
            ' The name goes in as the @BOOK_NAME parameter rather than into the SQL text, and the
            ' query runs on the book connection.
            Dim dta As DataTable = SqlHelper.ExecuteDatatable("SELECT ID, HEADER_TABLE FROM dbBOOKS WHERE BOOK_NAME=@BOOK_NAME", PROCNASA.CONFIG.CONN_STRING_BOOK, "@BOOK_NAME", bookName)
            ' With several rows of the same name, only the first row is read. With none, the empty
            ' record is returned unchanged.
            If dta.Rows.Count > 0 Then
                book.Id = CInt(dta.Rows(0)("ID"))
                book.HeaderTableName = dta.Rows(0)("HEADER_TABLE").ToString
            End If
            Return book
        End Function

        ''' <summary>
        ''' Reads the whole record and keeps only its ID, so it runs the same query as GetBook.
        ''' </summary>
        Public Function GetId(ByVal bookName As String) As Integer
            Return GetBook(bookName).Id
        End Function
    End Class
End Namespace

Namespace CONSOFT.CoreFoundation.eBOOK
    ''' <summary>
    ''' Copies source rows to the header table of their book. The header table holds BOOK_ID and
    ''' the columns of the source table; a row is matched by its ID, so copying it again replaces it.
    ''' </summary>
    Public Module ModFunciones
        ''' <summary>
        ''' For each row, one batch deletes by ID and then inserts BOOK_ID followed by every source
        ''' column in source order. The source table therefore needs an ID column, and the header
        ''' table needs columns of the same names.
        ''' </summary>
        Private Sub CopyToBook(ByVal dta As DataTable, ByVal headerTable As String, ByVal bookId As Integer)
            For Each dr As DataRow In dta.Rows
                Dim names As New List(Of String) From {"BOOK_ID"}
                Dim values As New List(Of String) From {"@BOOK_ID"}
                ' Flat list of name/value pairs in the form SqlHelper takes. For a source table
                ' with columns ID and NAME it ends as @BOOK_ID, bookId, @p0, the ID value, @p1,
                ' the NAME value, @ID, the ID value.
                Dim parameters As New List(Of Object) From {"@BOOK_ID", bookId}
                For Each column As DataColumn In dta.Columns
                    ' Brackets let column names that contain spaces or match reserved words pass
                    ' into the SQL.
                    names.Add("[" & column.ColumnName & "]")
                    ' Parameters are named by ordinal rather than by column name, so column names
                    ' that are not valid parameter identifiers still work.
                    values.Add("@p" & column.Ordinal)
                    parameters.Add("@p" & column.Ordinal)
                    parameters.Add(dr(column))
                Next
                ' @ID repeats the ID value already sent as a @p parameter; only the DELETE uses
                ' it.
                parameters.AddRange({"@ID", dr("ID")})
                ' Delete and insert are sent as one command. When the header table has no row with
                ' this ID, the row is simply inserted, which is why the insert and update wrappers
                ' can share this routine.
                SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM [{0}] WHERE ID=@ID; INSERT INTO [{0}] ({1}) VALUES ({2})", headerTable, String.Join(",", names), String.Join(",", values)),
                    PROCNASA.CONFIG.CONN_STRING_BOOK, parameters.ToArray())
            Next
        End Sub

        ''' <summary>
        ''' The insert and update variants make the same call, because CopyToBook already replaces
        ''' any row with the same ID.
        ''' </summary>
        Public Sub insertTabPassBook(ByVal dta As DataTable, ByVal headerTable As String, ByVal bookId As Integer)
            CopyToBook(dta, headerTable, bookId)
        End Sub

        Public Sub updateTabPassBook(ByVal dta As DataTable, ByVal headerTable As String, ByVal bookId As Integer)
            CopyToBook(dta, headerTable, bookId)
        End Sub

        Public Sub DeleteTabPassBook(ByVal dta As DataTable, ByVal headerTable As String)
            DeleteFromBook(dta, headerTable)
        End Sub

        Public Sub DeleteGroupsBook(ByVal dta As DataTable, ByVal headerTable As String)
            DeleteFromBook(dta, headerTable)
        End Sub

        ''' <summary>
        ''' Only the ID column of each row is read, with one DELETE per row. An empty table sends no
        ''' command.
        ''' </summary>
        Private Sub DeleteFromBook(ByVal dta As DataTable, ByVal headerTable As String)
            For Each dr As DataRow In dta.Rows
                SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM [{0}] WHERE ID=@ID", headerTable), PROCNASA.CONFIG.CONN_STRING_BOOK, "@ID", dr("ID"))
            Next
        End Sub

        Public Sub insertGroupsBook(ByVal dta As DataTable, ByVal headerTable As String, ByVal bookId As Integer)
            CopyToBook(dta, headerTable, bookId)
        End Sub

        Public Sub updateGroupsBook(ByVal dta As DataTable, ByVal headerTable As String, ByVal bookId As Integer)
            CopyToBook(dta, headerTable, bookId)
        End Sub

        Public Sub insertTabPuessBook(ByVal dta As DataTable, ByVal headerTable As String, ByVal bookId As Integer)
            CopyToBook(dta, headerTable, bookId)
        End Sub

        Public Sub updateTabPuessBook(ByVal dta As DataTable, ByVal headerTable As String, ByVal bookId As Integer)
            CopyToBook(dta, headerTable, bookId)
        End Sub
    End Module
End Namespace
