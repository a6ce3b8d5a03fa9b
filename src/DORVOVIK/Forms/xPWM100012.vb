' Handles the bar button clicks of a menu form that opens configuration screens and runs menu
' options. All of the nine action handlers share one pattern. Each one checks the inherited
' bEnableEvents flag and clears it, then shows a wait cursor and runs its action. Any exception is
' shown in a message box prefixed with the handler's name. Finally, each clears the program
' message, sets the flag back and restores the default cursor. An action either creates one of the
' xPWC screens directly, or builds a MenuOptions with a three-letter code, sets this form as its
' parent and calls PerformOption.
Imports LORVAVEX.CONSOFT.WinForms.DORVOVIK.Forms
Namespace DORVOVIK.Forms
Public Class xPWM100012

    Private Sub UserConfigBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles UserConfigBarButtonItem.ItemClick
        ' While the flag is False the click is silently ignored. This stops a second click from
        ' re-entering while an action is still running, which can happen because the message loop
        ' keeps running while a modal dialog is open.
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                Dim newForm As CONSOFT.WinForms.DORVOVIK.Forms.xPWC270010 = New CONSOFT.WinForms.DORVOVIK.Forms.xPWC270010
                ' When this form sits inside a parent form, the screen opens as a non-modal MDI
                ' child of that parent and is left alive after Show returns. Otherwise it runs as
                ' a modal dialog and is disposed once the dialog closes.
                If Not Me.ParentForm Is Nothing Then
                    newForm.MdiParent = Me.ParentForm
                    newForm.Show()
                Else
                    newForm.ShowDialog()
                    newForm.Dispose()
                End If
            Catch ex As Exception
                ' The handler name in the message tells the user which button failed. The
                ' exception is not rethrown, so execution continues into Finally.
                MessageBox.Show(String.Format("UserConfigBarButtonItem_ItemClick: {0}", ex.Message))
            Finally
                ' Finally runs on both success and failure. Without it, an exception would leave
                ' bEnableEvents False, and every guarded button on this form would stop
                ' responding.
                Me.SetProgramMessage("")
                Me.bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
    Private Sub SystemConfigBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles SystemConfigBarButtonItem.ItemClick
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                ' The code string is the only thing that decides which option MenuOptions
                ' performs; the other MenuOptions handlers differ only in this code and their
                ' message prefix. ParentForm is assigned before PerformOption so that the value is
                ' already set when the option runs.
                Dim oMenuOptions As New MenuOptions("AAB")
                oMenuOptions.ParentForm = Me
                oMenuOptions.PerformOption()
            Catch ex As Exception
                MessageBox.Show(String.Format("SystemConfigBarButtonItem_ItemClick: {0}", ex.Message))
            Finally
                Me.SetProgramMessage("")
                Me.bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
    Private Sub PermissionsBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles PermissionsBarButtonItem.ItemClick
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                Dim oMenuOptions As New MenuOptions("AAC")
                oMenuOptions.ParentForm = Me
                oMenuOptions.PerformOption()
            Catch ex As Exception
                MessageBox.Show(String.Format("PermissionsBarButtonItem_ItemClick: {0}", ex.Message))
            Finally
                Me.SetProgramMessage("")
                Me.bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
    Private Sub PositionConfigBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles PositionConfigBarButtonItem.ItemClick
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                ' Unlike the user configuration screen, this screen always opens modally, whatever
                ' ParentForm is. The Using block disposes the form even if ShowDialog throws.
                Using newForm As CONSOFT.WinForms.DORVOVIK.Forms.xPWC280010 = New CONSOFT.WinForms.DORVOVIK.Forms.xPWC280010
                    newForm.ShowDialog()
                End Using
            Catch ex As Exception
                MessageBox.Show(String.Format("PositionConfigBarButtonItem_ItemClick: {0}", ex.Message))
            Finally
                Me.SetProgramMessage("")
                Me.bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
    Private Sub GroupConfigBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles GroupConfigBarButtonItem.ItemClick
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                ' Follows the same modal pattern as the position screen; the form is disposed when
                ' the Using block ends.
                Using newForm As CONSOFT.WinForms.DORVOVIK.Forms.xPWC290010 = New CONSOFT.WinForms.DORVOVIK.Forms.xPWC290010
                    newForm.ShowDialog()
                End Using
            Catch ex As Exception
                MessageBox.Show(String.Format("GroupConfigBarButtonItem_ItemClick: {0}", ex.Message))
            Finally
                Me.SetProgramMessage("")
                Me.bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
    Private Sub MenuByUserBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles MenuByUserBarButtonItem.ItemClick
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                ' Same MenuOptions pattern as the system configuration button, here with code ABA.
                Dim oMenuOptions As New MenuOptions("ABA")
                oMenuOptions.ParentForm = Me
                oMenuOptions.PerformOption()
            Catch ex As Exception
                MessageBox.Show(String.Format("MenuByUserBarButtonItem_ItemClick: {0}", ex.Message))
            Finally
                Me.SetProgramMessage("")
                Me.bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
    Private Sub MenuByPositionBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles MenuByPositionBarButtonItem.ItemClick
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                Dim oMenuOptions As New MenuOptions("ABB")
                oMenuOptions.ParentForm = Me
                oMenuOptions.PerformOption()
            Catch ex As Exception
                MessageBox.Show(String.Format("MenuByPositionBarButtonItem_ItemClick: {0}", ex.Message))
            Finally
                Me.SetProgramMessage("")
                Me.bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
    Private Sub MenuByGroupBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles MenuByGroupBarButtonItem.ItemClick
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                Dim oMenuOptions As New MenuOptions("ABC")
                oMenuOptions.ParentForm = Me
                oMenuOptions.PerformOption()
            Catch ex As Exception
                MessageBox.Show(String.Format("MenuByGroupBarButtonItem_ItemClick: {0}", ex.Message))
            Finally
                Me.SetProgramMessage("")
                Me.bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
    Private Sub UserBookSincronizationBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles UserBookSincronizationBarButtonItem.ItemClick
        If Me.bEnableEvents Then
            Me.bEnableEvents = False
            Me.Cursor = Cursors.WaitCursor
            Try
                ' The last MenuOptions handler uses code BAA and is otherwise identical to the
                ' others.
                Dim oMenuOptions As New MenuOptions("BAA")
                oMenuOptions.ParentForm = Me
                oMenuOptions.PerformOption()
            Catch ex As Exception
                MessageBox.Show(String.Format("UserBookSincronizationBarButtonItem_ItemClick: {0}", ex.Message))
            Finally
                Me.SetProgramMessage("")
                Me.bEnableEvents = True
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Close is not wrapped in the bEnableEvents guard, so it runs even while another handler has
    ''' the flag cleared.
    ''' </summary>
    Private Sub ExitBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ExitBarButtonItem.ItemClick
        Me.Close()
    End Sub

    ''' <summary>
    ''' The override has an empty body and does not call MyBase. As a result, no center panel image
    ''' work runs for this form.
    ''' </summary>
    Protected Overrides Sub GetCenterPanelImage()

    End Sub
End Class
End Namespace
