Imports System.Data.SqlClient
Imports LORVAVEX.CONSOFT.WinForms.DORVOVIK.Forms

Public Class StartTests
    ''' <summary>
    ''' xUnit creates a fresh instance for every test, so the harness is configured again before
    ''' each one.
    ''' </summary>
    Public Sub New()
        Harness.Configure()
    End Sub

    <Fact>
    Public Sub LicenceIsRefusedOnTheShippedDatabase()
        Dim licence As New CLS_LIC_LOCAL With {.ConnectionString = CONFIG.CONN_STRING_BOOK}
        ' Both licence checks must fail against the shipped database: reading the licence object
        ' returns False and the validity check returns 0.
        Assert.False(licence.ReadLicInfo(CONFIG.LicenseObjectId))
        Assert.Equal(0, CLS_LIC_LOCAL.LicenciaValida([GLOBAL].CONFIG, "DORVOVIK", 0, "", "", 0))
    End Sub

    <Fact>
    Public Sub DataAccessReadsInsertsAndReportsErrors()
        Assert.Equal("DORVOVIK", SqlHelper.ExecuteScalar("SELECT CVESIS99 FROM dbSISTEMAS WHERE ID=@ID", CONFIG.CONN_STRING_PASS, "@ID", 1))
        ' Both inserts are rolled back, yet @@IDENTITY still returns the identity of the last
        ' insert, the dbMENU row; the next check confirms dbLICENCIAS kept nothing.
        Dim id As Integer = CInt(SqlHelper.ExecuteScalar("BEGIN TRAN;INSERT INTO dbLICENCIAS (OBJECT_ID) VALUES ('X');INSERT INTO dbMENU (CVESIS99, OPCION) VALUES ('OTRO', 'X') SELECT @@IDENTITY As 'Identity';ROLLBACK TRAN;", CONFIG.CONN_STRING_PASS))
        Assert.True(id > 9)
        Assert.Equal(0, Harness.Query("SELECT * FROM dbLICENCIAS").Rows.Count)
        Dim data As New DataAccess.CLS_DATA(CONFIG.CONN_STRING_BOOK)
        data.SetDataAdapter_("select * from dbBOOKS;")
        Dim books As New DataTable
        data.DataAdapter.Fill(books)
        Assert.Equal("dbENC3", books.Rows(2)("HEADER_TABLE"))
        ' Errors are not swallowed: the SqlException reaches the caller with the missing table
        ' named in its message.
        Dim failure As SqlException = Assert.Throws(Of SqlException)(Sub() SqlHelper.ExecuteNonQuery("UPDATE dbNOEXISTE SET A=1", CONFIG.CONN_STRING_PASS))
        Assert.Contains("dbNOEXISTE", failure.Message)
    End Sub

    ''' <summary>
    ''' Initials double as the name, position and group are both 1, and Insert must return a
    ''' positive id.
    ''' </summary>
    Private Shared Function NewUser(initials As String, login As String, password As String) As DORVOVIK_NET.CLS_USUARIO
        Dim user As New DORVOVIK_NET.CLS_USUARIO With {.m_INICIALES = initials, .m_NOMBRE = initials, .m_LOGIN = login, .m_PASS = password, .m_PUESTO = 1, .GroupId = 1}
        Assert.True(user.Insert() > 0)
        Return user
    End Function

    <Fact>
    Public Sub CommandLineLoginFindsTheUser()
        NewUser("CLI", "cli", "clave ñ")
        ' The password carries a non-ASCII ñ, and a wrong password must not match the same login.
        Assert.True(CLS_USUARIO.ExistUsuario_("cli", "clave ñ"))
        Assert.False(CLS_USUARIO.ExistUsuario_("cli", "otra"))
        Dim user As DORVOVIK_NET.CLS_USUARIO = DORVOVIK_NET.CLS_USUARIO.GetUsuarioByLogin_("cli")
        ' Group and position ids of 1 come back resolved to the codes ADMIN and GEN.
        Assert.Equal({"CLI", "ADMIN", "GEN", "1"}, {user.m_INICIALES, user.m_GroupCode, user.m_PositionCode, CStr(user.GroupId)})
    End Sub

    <Fact>
    Public Sub CommandLineOptionRunsWithoutTheMainWindow()
        Dim args() As String = {"login", "password", "AA", "extra"}
        Dim options As New MenuOptions(args(2))
        ' As SubMain.Main hands them on.
        If args.Length > 3 Then
            ' With more than three arguments the whole array, login and password included, becomes
            ' the parameter list, not just the extras.
            For Each s As String In args
                options.ParameterList.Add(s)
            Next
        End If
        Dim opened As Form = Nothing
        ' The first action runs the option and the second receives the window it opens, so option
        ' AA must reach the user screen with no main window.
        Harness.Run(Sub() options.PerformOption(), Sub(window) opened = window)
        Assert.Equal(args, options.ParameterList)
        Assert.IsType(Of xPWC270010)(opened)
    End Sub
End Class
