Namespace PROCNASA.Classes
    ''' <summary>
    ''' What users, positions and groups share: the level, the day-of-month range, the weekdays
    ''' (seven places in m_DIAS, a non-blank one sets its day), the hours and the permissions.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class CLS_HORARIO
        ''' <summary>
        ''' 0 for a record not yet stored; the edit screens choose Insert or Update from this value.
        ''' </summary>
        Protected Friend m_ID As Integer
        ''' <summary>
        ''' A new record defaults to level 99, days 1 to 31 and no weekdays.
        ''' </summary>
        Protected Friend m_NIVEL As Integer = 99
        Protected Friend m_DIAINI As Integer = 1
        Protected Friend m_DIAFIN As Integer = 31
        Protected Friend m_DIAS As String = "       "
        Protected Friend m_HORAINI As Date
        Protected Friend m_HORAFIN As Date
        ''' <summary>
        ''' Weekday flags that the edit screens read to show the days; Tomar writes days through
        ''' m_DIAS instead.
        ''' </summary>
        Protected Friend m_LUNES, m_MARTES, m_MIERCOLES, m_JUEVES, m_VIERNES, m_SABADO, m_DOMINGO As Boolean
        ''' <summary>
        ''' Set on a fresh record so it is never Nothing; the edit screens replace it with the
        ''' permissions of the current system.
        ''' </summary>
        Protected Friend m_PERMISOS As New CLS_PERMISOS

        Public Property ID As Integer
            Get
                Return m_ID
            End Get
            Set(ByVal value As Integer)
                m_ID = value
            End Set
        End Property

        ''' <summary>
        ''' Each returns the affected row count, and the screens treat a count above 0 as saved.
        ''' </summary>
        Public MustOverride Function Insert() As Integer
        Public MustOverride Function Update() As Integer
    End Class

    <Serializable()>
    Public MustInherit Class CLS_PUESTO
        Inherits CLS_HORARIO
        Public Property Clave As String = ""
        Public Property Descripcion As String = ""
    End Class

    <Serializable()>
    Public MustInherit Class CLS_GROUP
        Inherits CLS_PUESTO
        ''' <summary>
        ''' Deletes by key, not by ID.
        ''' </summary>
        Public MustOverride Function Delete(ByVal Code As String) As Integer
    End Class

    <Serializable()>
    Public MustInherit Class CLS_USUARIO
        Inherits CLS_HORARIO
        Protected Friend m_INICIALES As String = ""
        Protected Friend m_NOMBRE As String = ""
        Protected Friend m_LOGIN As String = ""
        Protected Friend m_PASS As String = ""
        Protected Friend m_EMAIL As String = ""
        Protected Friend m_CODIGO As String = ""
        Protected Friend m_PUESTO As Integer
        Protected Friend m_IdJefe As Integer
        Protected Friend m_UseEmail As Integer
        ''' <summary>
        ''' The edit screen reads and writes this value only through GroupId.
        ''' </summary>
        Protected Friend m_GroupId As Integer
        Protected Friend m_GroupCode As String = ""
        Protected Friend m_PositionCode As String = ""

        Public Property GroupId As Integer
            Get
                Return m_GroupId
            End Get
            Set(ByVal value As Integer)
                m_GroupId = value
            End Set
        End Property

        Public MustOverride Function Delete() As Integer

        ''' <summary>True when a user has this login and, once decoded, this password.</summary>
        Public Shared Function ExistUsuario_(ByVal login As String, ByVal password As String) As Boolean
            ' Every user with this login is tried. The first whose PASET, passed through
            ' Funciones.Decodifica_, equals the password gives True, and an unknown login gives
            ' False.
            Dim dta As DataTable = DataAccess.SqlHelper.ExecuteDatatable("SELECT PASET FROM dbTABPASS WHERE LOGIN=@LOGIN", CONFIG.CONN_STRING_PASS, "@LOGIN", login)
            For Each dr As DataRow In dta.Rows
                If Funciones.Decodifica_(dr("PASET").ToString) = password Then Return True
            Next
            Return False
        End Function
    End Class
End Namespace
