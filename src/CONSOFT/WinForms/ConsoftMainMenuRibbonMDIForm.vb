Namespace CONSOFT.WinForms
    ''' <summary>
    ''' Main window of a module: the ribbon with its application menu, the image lists, a tool bar
    ''' on the right, a status line and the MDI area where the screens open.
    ''' </summary>
    Public Class ConsoftMainMenuRibbonMDIForm
        Inherits DevExpress.XtraBars.Ribbon.RibbonForm

        Protected Friend RibbonControl As New DevExpress.XtraBars.Ribbon.RibbonControl
        Protected Friend MainApplicationMenu As New DevExpress.XtraBars.Ribbon.ApplicationMenu
        Protected Friend MainDefaultLookAndFeel As New DevExpress.LookAndFeel.DefaultLookAndFeel
        Protected Friend LargeImage As New DevExpress.Utils.ImageCollection
        Protected Friend SmallImageStatus As New DevExpress.Utils.ImageCollection
        Protected Friend XtraConsoftToolBar1 As New Panel With {.Dock = DockStyle.Right}
        Protected Friend ProgramMessage As New ToolStripStatusLabel

        ' Re-entry guard of the menu handlers: False while one of them runs.
        Public bEnableEvents As Boolean = True

        Public Sub New()
            IsMdiContainer = True
            Dim statusLine As New StatusStrip
            statusLine.Items.Add(ProgramMessage)
            Controls.AddRange(New Control() {XtraConsoftToolBar1, RibbonControl, statusLine})
        End Sub

        Public Sub SetProgramMessage(ByVal message As String)
            ProgramMessage.Text = message
        End Sub

        ''' <summary>Called when the window loads, to set the picture of the centre panel.</summary>
        Protected Overridable Sub GetCenterPanelImage()
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            GetCenterPanelImage()
            MyBase.OnLoad(e)
        End Sub
    End Class
End Namespace
