Imports LORVAVEX.DORVOVIK.Forms

Public Class MainWindowTests
    Public Sub New()
        Harness.Configure()
    End Sub

    <Fact>
    Public Sub ItemsReachTheirHandlers()
        Harness.Run(
            Sub()
                Dim main As New xPWM100012
                Harness.Open(main)
                ' The ribbon holds exactly one TabControl, and its page captions are the top-level
                ' menu groups.
                Dim tabs As TabControl = main.RibbonControl.Controls.OfType(Of TabControl).Single()
                Assert.Equal({"A. Configuracion", "B. Procesos"}, tabs.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
                Assert.NotNull(Harness.Find(Of GroupBox)(tabs, "B. Permisos de Menu"))
                Assert.NotNull(Harness.Find(Of Button)(tabs, "&A. Sincronizar Book Usuarios"))
                ' The message is set so the check after the click can show that handling a click
                ' clears it.
                main.SetProgramMessage("trabajando")
                Harness.Click(main, "B. Sistemas")
                Assert.IsType(Of DORVOVIK_NET.PC160010)(main.MdiChildren.Single())
                ' After a handler finishes, the message is empty, bEnableEvents is on again and
                ' the cursor is back to the default.
                Assert.Equal("", main.ProgramMessage.Text)
                Assert.True(main.bEnableEvents)
                Assert.Equal(Cursors.Default, main.Cursor)

                ' The re-entry guard: while it is off, a click does nothing.
                main.bEnableEvents = False
                Harness.Click(main, "&C. Permisos")
                ' Still exactly one child: the click on Permisos was ignored while the guard was
                ' off.
                Assert.Single(main.MdiChildren)

                ' A handler that fails names itself, and leaves the guard on again.
                main.bEnableEvents = True
                ' Port 1 makes every connection fail within the 3-second timeout, so the per-user
                ' handler throws. The single recorded box must begin with that handler's name.
                Harness.Configure("1")
                Harness.Click(main, "&A. Por Usuario")
                Assert.StartsWith("MenuByUserBarButtonItem_ItemClick: ", Harness.Messages.Single())
                Assert.True(main.bEnableEvents)
            End Sub)
    End Sub

    <Fact>
    Public Sub ApplicationMenuHoldsItsSubItemsAndExitCloses()
        Harness.Run(
            Sub()
                Dim main As New xPWM100012
                Harness.Open(main)
                Dim menu As ToolStripMenuItem = CType(main.RibbonControl.Controls.OfType(Of MenuStrip).Single().Items(0), ToolStripMenuItem)
                Dim captions = Function(item As ToolStripMenuItem) item.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray()
                Assert.Equal({"&A. Configuracion", "&B. Procesos", "&Z. Salir"}, captions(menu))
                Assert.Equal({"&A. General", "&B. Permisos de Menu"}, captions(CType(menu.DropDownItems(0), ToolStripMenuItem)))
                ' Item 2 is "&Z. Salir". After its click and one message pump, the main window is
                ' either disposed or hidden.
                menu.DropDownItems(2).PerformClick()
                Application.DoEvents()
                Assert.True(main.IsDisposed OrElse Not main.Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub UnknownOrEmptyOptionOnlyWarns()
        Harness.Run(
            Sub()
                Dim before As Integer = Application.OpenForms.Count
                ' Both an unknown code and an empty code must show only the invalid-option box,
                ' which the harness closes, so the count of open forms is unchanged.
                Call New MenuOptions("ZZ").PerformOption()
                Call New MenuOptions("").PerformOption()
                Assert.Equal(before, Application.OpenForms.Count)
            End Sub)
        ' Checked after Run returns, once the UI thread has recorded the text of both boxes.
        Assert.Equal({"La opción especificada no es una opción válida para el programa.", "La opción especificada no es una opción válida para el programa."}, Harness.Messages)
    End Sub
End Class
