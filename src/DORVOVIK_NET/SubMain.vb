' Starts the application by loading the shared configuration and checking the license and database
' reachability. It can then sign in a user from the command-line arguments. After that it either
' runs one menu option and exits, or shows the main form modally. GetConfiguracionGeneral must
' succeed first, because it fills PROCNASA.GLOBAL.CONFIG, which the user lookup and license check
' read. When licensing blocks startup, ExecuteChkNet launches CHK_NET.exe and the process then
' ends.
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.Classes
Imports LORVAVEX.PROCNASA.Funciones
Imports LORVAVEX.DORVOVIK.Forms

Namespace DORVOVIK_NET
Module SubMain

    Public Sub Main(ByVal aArrgs() As String)
        Dim _frm As Form
        Dim _login As String = ""
        Dim _password As String = ""
        Try

            ' End stops the process at once. GetConfiguracionGeneral returns False when a database
            ' probe fails, and also by default after its catch block shows an error.
            If Not GetConfiguracionGeneral() Then End

            PROCNASA.GLOBAL.CONFIG.CLAVE_SISTEMA = gSISTEMA

            ' Argument layout is 0 login, 1 optional password (empty if absent), 2 menu option
            ' name, 3 and later option parameters. An unknown user ends the application after the
            ' warning.
            If aArrgs.Length > 0 Then
                _login = aArrgs(0)
                If aArrgs.Length > 1 Then _password = aArrgs(1)
                If CLS_USUARIO.ExistUsuario_(_login, _password) Then
                    PROCNASA.GLOBAL.gUsuario = CLS_USUARIO.GetUsuarioByLogin_(_login)
                Else
                    MessageBox.Show("No existe el usuario", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End
                End If
            End If
            If aArrgs.Length > 2 Then
                Dim strOptionName As String = aArrgs(2)
                Dim objMenuOptions As New MenuOptions(strOptionName)
                If aArrgs.Length > 3 Then
                    ' With four or more arguments, every argument is added to ParameterList,
                    ' including login, password and option name. For example, "u p OPT X" yields
                    ' four entries.
                    For Each s As String In aArrgs
                        objMenuOptions.ParameterList.Add(s)
                    Next
                End If
                ' End after the option runs means the main form is never shown in this mode.
                objMenuOptions.PerformOption()
                End
            End If

            ' Both branches build the same form, so supplying credentials does not change which
            ' form opens.
            If _login.Trim <> "" And _password.Trim <> "" Then
                _frm = New xPWM100012
            Else
                _frm = New xPWM100012
            End If
            _frm.ShowDialog()

        Catch ex As Exception
            ' Any startup exception is reported with a "Main" prefix, and Main then returns, which
            ' closes the application.
            MessageBox.Show(String.Format("Main : {0}", ex.Message))
        End Try

    End Sub

    Private Function GetConfiguracionGeneral() As Boolean
        Dim _Conn As SqlConnection = Nothing
        Dim lsConexPct As String = ""
        Dim lsConexSal As String = ""
        Dim lnRes As Integer
        Dim lnRefrendoDict As Integer
        Try

            ' Read must run before the connection strings and system key are copied from its
            ' properties into the CONN_STRING fields.
            PROCNASA.GLOBAL.CONFIG.Read()

            PROCNASA.GLOBAL.CONFIG.CONN_STRING_SIST = PROCNASA.GLOBAL.CONFIG.EstuderConnectionString
            PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS = PROCNASA.GLOBAL.CONFIG.PassConnectionString
            PROCNASA.GLOBAL.CONFIG.CONN_STRING_BOOK = PROCNASA.GLOBAL.CONFIG.SystemConnectionString

            PROCNASA.GLOBAL.CONFIG.CLAVE_SISTEMA = gSISTEMA

            PROCNASA.GLOBAL.CONFIG = PROCNASA.GLOBAL.CONFIG

            PROCNASA.GLOBAL.CONFIG.CONN_STRING_SIST = PROCNASA.GLOBAL.CONFIG.EstuderConnectionString
            PROCNASA.GLOBAL.CONFIG.CONN_STRING_PASS = PROCNASA.GLOBAL.CONFIG.PassConnectionString
            PROCNASA.GLOBAL.CONFIG.CONN_STRING_BOOK = PROCNASA.GLOBAL.CONFIG.SystemConnectionString

            PROCNASA.GLOBAL.CONFIG.CLAVE_SISTEMA = gSISTEMA

            Dim objLIC As New CLS_LIC_LOCAL
            objLIC.ConnectionString = PROCNASA.GLOBAL.CONFIG.CONN_STRING_BOOK

            ' SI OCURRIO ALGUN ERROR AL LEER LA INFO DEL LICENCIAMIENTO, ENTONCES RECHAZAR
            If Not objLIC.ReadLicInfo(PROCNASA.GLOBAL.CONFIG.LicenseObjectId) Then
                MessageBox.Show("El sistema no puede leer informacion de licenciamiento. ", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ExecuteChkNet()
                End
            End If

            ' Results of 1 or more go on to the LicenciaValida check. If that check returns 0,
            ' results 1 and 2 only warn and continue, while higher results warn, launch CHK_NET
            ' and end. Results below 1 skip the check.
            lnRes = objLIC.ValidateLicInfo()

            ' SI ES POSIBLE CONTINUAR, VALIDAR QUE LA LICENCIA SIGA VIGENTE
            If lnRes >= 1 Then
                If CLS_LIC_LOCAL.LicenciaValida(PROCNASA.GLOBAL.CONFIG, gSISTEMA, CInt(PROCNASA.GLOBAL.CONFIG.LicenseCode), lsConexPct, lsConexSal, lnRefrendoDict) = 0 Then
                    If lnRes = 1 Or lnRes = 2 Then
                        MessageBox.Show("Hay actualizaciones del sistema disponibles. Favor de usar el sistema en una estacion con acceso a Internet.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Else
                        MessageBox.Show("Han pasado mas de 6 meses desde su ultima actualizacion. Favor de usar el sistema en una estacion con acceso a Internet.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        ExecuteChkNet()
                        End
                    End If
                End If
            End If

            ' Opening and closing only proves the system database is reachable. A failure returns
            ' False, so Main ends.
            Try
                _Conn = New SqlConnection(PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                _Conn.Open()
                _Conn.Close()
            Catch Err As Exception
                MessageBox.Show("No se encuentra disponible la Base de Datos del Sistema. Consulte con su administrador de sistemas", "Presione el boton para continuar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            Finally
                _Conn.Dispose()
            End Try
            ' Same reachability probe, against the user database connection string.
            Try
                _Conn = New SqlConnection(PROCNASA.GLOBAL.CONFIG.PassConnectionString)
                _Conn.Open()
                _Conn.Close()
            Catch Err As Exception
                MessageBox.Show("No se encuentra disponible la Base de Datos de Usuarios. Consulte con su administrador de sistemas", "Presione el boton para continuar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            Finally
                _Conn.Close()
            End Try

            Return True

        Catch ex As Exception
            ' After this message the function returns its default False, so Main ends.
            MessageBox.Show("GetConfiguracionGeneral : " & ex.Message)
        End Try

    End Function

    Private Sub ExecuteChkNet()
        Dim objProcessInfo As New System.Diagnostics.ProcessStartInfo
        Dim objProcess As New System.Diagnostics.Process
        Dim strsucursal As String = Application.StartupPath
        ' The executable path is built from the startup folder through mod_path_. The process
        ' starts without waiting, and its working directory is the current directory, which may
        ' differ from the startup folder.
        objProcessInfo = New System.Diagnostics.ProcessStartInfo(mod_path_(strsucursal) + "CHK_NET.exe")
        objProcessInfo.WorkingDirectory = Environment.CurrentDirectory
        objProcess.StartInfo = objProcessInfo
        objProcess.Start()

    End Sub

End Module

End Namespace
