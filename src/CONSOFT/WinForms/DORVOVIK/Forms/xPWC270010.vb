Imports LORVAVEX.PROCNASA.Classes
Imports LORVAVEX.PROCNASA.DataAccess

Namespace CONSOFT.WinForms.DORVOVIK.Forms
    ''' <summary>Users (dbTABPASS): find by initials, create, modify, delete.</summary>
    Public Class xPWC270010
        Inherits HorarioEditForm

        Protected Friend ReadOnly txtLogin As New TextBox
        Protected Friend ReadOnly txtPassword As New TextBox With {.PasswordChar = "*"c}
        Protected Friend ReadOnly txtEmail As New TextBox With {.Width = 250}
        ''' <summary>
        ''' Drop-down only, so the user can pick only the IDs that Llenar loaded.
        ''' </summary>
        Protected Friend ReadOnly cboPuesto As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        Protected Friend ReadOnly cboGrupo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        Protected Friend ReadOnly txtCodigo As New TextBox
        ''' <summary>
        ''' Holds another user's ID as a plain number, with 0 when unset.
        ''' </summary>
        Protected Friend ReadOnly nudJefe As New NumericUpDown With {.Maximum = Integer.MaxValue}
        Protected Friend ReadOnly chkUsarEmail As New CheckBox With {.Text = "Usar e-mail"}

        Public Sub New()
            ' Initials serve as the key and the name as the description in the shared fields.
            MyBase.New("Usuarios", "Iniciales", "Nombre")
            AddField("Login", txtLogin)
            AddField("Contraseña", txtPassword)
            AddField("E-mail", txtEmail)
            AddField("Puesto", cboPuesto)
            AddField("Grupo", cboGrupo)
            AddField("Codigo", txtCodigo)
            AddField("Jefe (ID)", nudJefe)
            ' The caption is empty because the check box carries its own text.
            AddField("", chkUsarEmail)
        End Sub

        ''' <summary>
        ''' Both queries alias the shown column as CLAVE so one routine can bind either list; the
        ''' value is the row ID.
        ''' </summary>
        Private Shared Sub Llenar(ByVal combo As ComboBox, ByVal sql As String)
            combo.DisplayMember = "CLAVE"
            combo.ValueMember = "ID"
            combo.DataSource = SqlHelper.ExecuteDatatable(sql, PROCNASA.CONFIG.CONN_STRING_PASS)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            ' The lists are filled before the base OnLoad, whose Mostrar selects the user's
            ' position and group in them.
            Llenar(cboPuesto, "SELECT ID, CVEPUESS AS CLAVE FROM dbTABPUESS ORDER BY CVEPUESS")
            Llenar(cboGrupo, "SELECT ID, GROUP_NAME AS CLAVE FROM dbGROUPS ORDER BY GROUP_NAME")
            MyBase.OnLoad(e)
        End Sub

        ''' <summary>
        ''' Typed view of registro. The cast holds because Buscar and Nuevo here only produce users.
        ''' </summary>
        Private ReadOnly Property Usuario As DORVOVIK_NET.CLS_USUARIO
            Get
                Return CType(registro, DORVOVIK_NET.CLS_USUARIO)
            End Get
        End Property

        Protected Overrides Function Buscar(ByVal clave As String) As CLS_HORARIO
            ' The base treats Nothing as an unknown key.
            Return DORVOVIK_NET.CLS_USUARIO.GetUsuarioByIniciales_(clave)
        End Function

        Protected Overrides Function Nuevo(ByVal clave As String) As CLS_HORARIO
            Return New DORVOVIK_NET.CLS_USUARIO With {.m_INICIALES = clave}
        End Function

        Protected Overrides Function LeerPermisos(ByVal sistemaId As Integer, ByVal id As Integer) As CLS_PERMISOS
            Return CLS_PERMISOS.GetPermisosByUserAndSystem_(sistemaId, id)
        End Function

        Protected Overrides Function Eliminar() As Integer
            Return Usuario.Delete()
        End Function

        Protected Overrides Sub Mostrar()
            txtClave.Text = Usuario.m_INICIALES
            txtDescripcion.Text = Usuario.m_NOMBRE
            txtLogin.Text = Usuario.m_LOGIN
            txtPassword.Text = Usuario.m_PASS
            txtEmail.Text = Usuario.m_EMAIL
            ' A value of 0 means unset, so the list keeps its current selection instead of trying
            ' to select a missing ID.
            If Usuario.m_PUESTO > 0 Then cboPuesto.SelectedValue = Usuario.m_PUESTO
            If Usuario.GroupId > 0 Then cboGrupo.SelectedValue = Usuario.GroupId
            txtCodigo.Text = Usuario.m_CODIGO
            nudJefe.Value = Usuario.m_IdJefe
            ' Stored as an integer flag; only 1 checks the box.
            chkUsarEmail.Checked = Usuario.m_UseEmail = 1
            MyBase.Mostrar()
        End Sub

        Protected Overrides Sub Tomar()
            If Usuario.ID = 0 Then Usuario.m_INICIALES = txtClave.Text.Trim
            Usuario.m_NOMBRE = txtDescripcion.Text.Trim
            Usuario.m_LOGIN = txtLogin.Text.Trim
            ' Unlike the other text fields, the password is taken untrimmed, so leading and
            ' trailing spaces are kept.
            Usuario.m_PASS = txtPassword.Text
            Usuario.m_EMAIL = txtEmail.Text.Trim
            ' With an empty list, SelectedValue is Nothing and CInt gives 0.
            Usuario.m_PUESTO = CInt(cboPuesto.SelectedValue)
            Usuario.GroupId = CInt(cboGrupo.SelectedValue)
            Usuario.m_CODIGO = txtCodigo.Text.Trim
            Usuario.m_IdJefe = CInt(nudJefe.Value)
            Usuario.m_UseEmail = If(chkUsarEmail.Checked, 1, 0)
            MyBase.Tomar()
        End Sub
    End Class
End Namespace
