' Turns a menu option key into an action: the key is normalized and matched against aliases, and
' each match either opens a configuration form or runs a replication of users, positions and
' groups to the book. Forms open as non-modal MDI children when the inherited ParentForm is set,
' and modally otherwise. Unknown keys only show a message.
Imports LORVAVEX.MINETRA.WinForms.Common
Imports LORVAVEX.MINETRA.WinForms.DORVOVIK.Forms

Public Class MenuOptions
    Inherits BaseMenuOptions

    ''' <summary>
    ''' The key is handed unchanged to the base constructor, and matching waits until PerformOption.
    ''' </summary>
    Public Sub New(ByVal MenuOptionKeys As String)
        MyBase.New(MenuOptionKeys)
    End Sub

    Public Overrides Sub PerformOption()
        ' Trimming and upper-casing make the match ignore padding and case, so " aab " reaches the
        ' user edit form just as "AA" does.
        Select Case m_OptionKeys.Trim().ToUpper()
            Case "AA", "AAA", "XPM100012" : PerformUserEditForm()
            Case "AB", "AAB", "PC160010" : PerformSystemConfigurationForm()
            Case "AC", "AAC", "PC150010" : PerformPermitionsConfigurationForm()
            Case "AD", "AAD", "PC120010" : PerformPositionConfigurationForm()
            Case "AE", "AAE", "PC170010" : PerformGroupConfigurationForm()
            ' Unlike the first five options, which each take three aliases, the ABx and BAA keys
            ' have a single alias.
            Case "ABA" : PerformMenuByUserConfigurationForm()
            Case "ABB" : PerformMenuByPositionConfigurationForm()
            Case "ABC" : PerformMenuByGroupConfigurationForm()
            Case "BAA" : PerfomUserBookReplication()
            Case Else : MessageBox.Show("La opción especificada no es una opción válida para el programa.")
        End Select
    End Sub

    Private Sub PerformUserEditForm()
        Dim frm As New CONSOFT.WinForms.DORVOVIK.Forms.xPWC270010
        ' As an MDI child the form shows and returns at once; without a parent, ShowDialog blocks
        ' until the form closes.
        If ParentForm IsNot Nothing Then
            frm.MdiParent = ParentForm
            frm.Show()
        Else
            frm.ShowDialog()
        End If
    End Sub

    Private Sub PerformSystemConfigurationForm()
        Dim frm As New DORVOVIK_NET.PC160010
        If ParentForm IsNot Nothing Then
            frm.MdiParent = ParentForm
            frm.Show()
        Else
            frm.ShowDialog()
        End If
    End Sub

    Private Sub PerformPermitionsConfigurationForm()
        Dim frm As New DORVOVIK_NET.PC150010
        If ParentForm IsNot Nothing Then
            frm.MdiParent = ParentForm
            frm.Show()
        Else
            frm.ShowDialog()
        End If
    End Sub

    Private Sub PerformPositionConfigurationForm()
        Dim frm As New CONSOFT.WinForms.DORVOVIK.Forms.xPWC280010
        If ParentForm IsNot Nothing Then
            frm.MdiParent = ParentForm
            frm.Show()
        Else
            frm.ShowDialog()
        End If
    End Sub

    Private Sub PerformGroupConfigurationForm()
        Dim frm As New CONSOFT.WinForms.DORVOVIK.Forms.xPWC290010
        ' This form always opens modally, whatever ParentForm is, so it can be disposed as soon as
        ' ShowDialog returns.
        frm.ShowDialog()
        frm.Dispose()
    End Sub

    Private Sub PerformMenuByUserConfigurationForm()
        Dim frm As New MINETRA.WinForms.Estuder.Forms.xESC120011
        If ParentForm IsNot Nothing Then
            frm.MdiParent = ParentForm
            frm.Show()
        Else
            frm.ShowDialog()
        End If
    End Sub

    Private Sub PerformMenuByPositionConfigurationForm()
        Dim frm As New MINETRA.WinForms.Estuder.Forms.xESC150011
        If ParentForm IsNot Nothing Then
            frm.MdiParent = ParentForm
            frm.Show()
        Else
            frm.ShowDialog()
        End If
    End Sub

    Private Sub PerformMenuByGroupConfigurationForm()
        Dim frm As New MINETRA.WinForms.Estuder.Forms.xESC140011
        If ParentForm IsNot Nothing Then
            frm.MdiParent = ParentForm
            frm.Show()
        Else
            frm.ShowDialog()
        End If
    End Sub

    Private Sub PerfomUserBookReplication()
        Dim oUsuarios As New DORVOVIK_NET.CLS_USUARIO
        Dim oPosiciones As New DORVOVIK_NET.CLS_POSITION
        Dim oGrupos As New DORVOVIK_NET.CLS_GROUP
        ' The updates run in order, users, then positions, then groups. An exception from one
        ' skips the rest and the completion message.
        oUsuarios.UpdateAllUsersToBook()
        oPosiciones.UpdateAllPositionsToBook()
        oGrupos.UpdateAllGroupsToBook()
        MessageBox.Show("Sincronizacion terminada", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class
