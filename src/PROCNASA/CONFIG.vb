Imports System.Configuration

Namespace PROCNASA
    ''' <summary>
    ''' Settings of the program, read from App.config. They are Shared, so they can be imported for
    ''' their members as well as handed on through GLOBAL.CONFIG.
    ''' </summary>
    Public Class CONFIG
        Public Shared EstuderConnectionString As String
        Public Shared PassConnectionString As String
        Public Shared SystemConnectionString As String
        Public Shared LicenseObjectId As String
        Public Shared LicenseCode As String
        Public Shared CONN_STRING_SIST As String
        Public Shared CONN_STRING_PASS As String
        Public Shared CONN_STRING_BOOK As String
        Public Shared CLAVE_SISTEMA As String

        Public Shared Sub Read()
            EstuderConnectionString = ConfigurationManager.ConnectionStrings("Estuder").ConnectionString
            PassConnectionString = ConfigurationManager.ConnectionStrings("Pass").ConnectionString
            SystemConnectionString = ConfigurationManager.ConnectionStrings("System").ConnectionString
            LicenseObjectId = ConfigurationManager.AppSettings("LicenseObjectId")
            LicenseCode = ConfigurationManager.AppSettings("LicenseCode")
        End Sub
    End Class

    Public Module [GLOBAL]
        Public CONFIG As New CONFIG
        ' The logged-in user; an empty user (ID 0) until a login is given.
        Public gUsuario As Classes.CLS_USUARIO = New DORVOVIK_NET.CLS_USUARIO
    End Module
End Namespace
