' STAND-IN for the DevExpress WinForms suite, which no registry here serves. It holds only the
' members that the program calls and draws them with plain Windows Forms: the ribbon pages are
' tabs, each page group a box of buttons, a button click raises the item's ItemClick, and the
' application menu is a drop-down holding its sub-items.
Imports System.ComponentModel

Namespace DevExpress.Utils
    Public Class ImageOptions
        Public Property ImageIndex As Integer = -1
        Public Property LargeImageIndex As Integer = -1
    End Class

    Public Class BaseToolTipItem
    End Class

    Public Class ToolTipItem
        Inherits BaseToolTipItem
        Public Property Text As String
        Public Property LeftIndent As Integer
    End Class

    Public Class ToolTipTitleItem
        Inherits ToolTipItem
    End Class

    Public Class ToolTipSeparatorItem
        Inherits BaseToolTipItem
    End Class

    Public Class SuperToolTip
        Public ReadOnly Property Items As New List(Of BaseToolTipItem)

        Public Overrides Function ToString() As String
            Dim lines As New List(Of String)
            For Each item As BaseToolTipItem In Items
                If TypeOf item Is ToolTipItem Then lines.Add(CType(item, ToolTipItem).Text)
            Next
            Return String.Join(Environment.NewLine, lines)
        End Function
    End Class

    ''' <summary>Image data of an ImageCollection as the resx holds it (a blank placeholder here).</summary>
    <TypeConverter(GetType(ImageCollectionStreamerConverter))>
    Public Class ImageCollectionStreamer
        Public Property Data As String
    End Class

    Public Class ImageCollectionStreamerConverter
        Inherits TypeConverter
        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String)
        End Function
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object) As Object
            Return New ImageCollectionStreamer With {.Data = CStr(value)}
        End Function
    End Class

    ''' <summary>The image names; nothing here shows the images, so they are not kept.</summary>
    Public Class ImageKeys
        Public Sub SetKeyName(index As Integer, name As String)
        End Sub
    End Class

    Public Class ImageCollection
        Inherits Component
        Implements ISupportInitialize
        Public Property ImageStream As ImageCollectionStreamer
        Public ReadOnly Property Images As New ImageKeys
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class AppearanceOptions
        Public Property UseImage As Boolean
    End Class

    Public Class AppearanceObject
        Public Property Image As Image
        Public ReadOnly Property Options As New AppearanceOptions
    End Class
End Namespace

Namespace DevExpress.LookAndFeel
    Public Class UserLookAndFeel
        Public Property SkinName As String
    End Class

    Public Class DefaultLookAndFeel
        Inherits Component
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel
    End Class
End Namespace

Namespace DevExpress.XtraBars
    Public Class ItemClickEventArgs
        Inherits EventArgs
        Public Sub New(item As BarItem)
            Me.Item = item
        End Sub
        Public ReadOnly Property Item As BarItem
    End Class

    Public Class BarItem
        Public Property Caption As String
        Public Property Description As String
        Public Property Id As Integer
        Public Property Name As String
        Public Property SuperTip As Utils.SuperToolTip
        Public ReadOnly Property ImageOptions As New Utils.ImageOptions
        Public Event ItemClick(sender As Object, e As ItemClickEventArgs)

        Friend Sub RaiseItemClick()
            RaiseEvent ItemClick(Me, New ItemClickEventArgs(Me))
        End Sub
    End Class

    Public Class BarButtonItem
        Inherits BarItem
    End Class

    Public Class LinkPersistInfo
        Public Sub New(item As BarItem)
            Me.Item = item
        End Sub
        Public ReadOnly Property Item As BarItem
    End Class

    Public Class BarSubItem
        Inherits BarItem
        Public ReadOnly Property LinksPersistInfo As New List(Of LinkPersistInfo)
    End Class
End Namespace

Namespace DevExpress.XtraBars.Ribbon
    Public Class RibbonPageGroup
        Public Property Name As String
        Public Property Text As String
        Public ReadOnly Property ImageOptions As New Utils.ImageOptions
        Public ReadOnly Property ItemLinks As New List(Of BarItem)
    End Class

    Public Class RibbonPage
        Public Property Name As String
        Public Property Text As String
        Public ReadOnly Property ImageOptions As New Utils.ImageOptions
        Public ReadOnly Property Groups As New List(Of RibbonPageGroup)
    End Class

    Public Class ApplicationMenu
        Inherits Component
        Implements ISupportInitialize
        Public ReadOnly Property ItemLinks As New List(Of BarItem)
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RibbonQuickAccessToolbar
        Public Property ShowCustomizeItem As Boolean = True
    End Class

    ''' <summary>The ribbon: a menu strip with the application menu above a tab per page.</summary>
    Public Class RibbonControl
        Inherits Control
        Implements ISupportInitialize

        Public Property ApplicationButtonDropDownControl As ApplicationMenu
        Public Property ApplicationIcon As Bitmap
        Public Property MaxItemId As Integer
        Public ReadOnly Property ExpandCollapseItem As New BarButtonItem
        Public ReadOnly Property Toolbar As New RibbonQuickAccessToolbar
        Public ReadOnly Property Items As New List(Of BarItem)
        Public ReadOnly Property Pages As New List(Of RibbonPage)
        Private ReadOnly tips As New ToolTip

        Public Sub New()
            Dock = DockStyle.Top
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            Controls.Clear()
            Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
            For Each page As RibbonPage In Pages
                Dim tab As New TabPage(page.Text) With {.Name = page.Name}
                Dim groupsPanel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False, .AutoScroll = True}
                For Each group As RibbonPageGroup In page.Groups
                    Dim box As New GroupBox With {.Text = group.Text, .Name = group.Name, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
                    Dim buttons As New FlowLayoutPanel With {.Location = New Point(3, 16), .AutoSize = True, .WrapContents = False}
                    For Each item As BarItem In group.ItemLinks
                        Dim button As New Button With {.Text = item.Caption, .Name = item.Name, .AutoSize = True}
                        Dim clicked As BarItem = item
                        AddHandler button.Click, Sub() clicked.RaiseItemClick()
                        If item.SuperTip IsNot Nothing Then tips.SetToolTip(button, item.SuperTip.ToString())
                        buttons.Controls.Add(button)
                    Next
                    box.Controls.Add(buttons)
                    groupsPanel.Controls.Add(box)
                Next
                tab.Controls.Add(groupsPanel)
                tabs.TabPages.Add(tab)
            Next
            Controls.Add(tabs)
            If ApplicationButtonDropDownControl IsNot Nothing Then
                Dim strip As New MenuStrip With {.Dock = DockStyle.Top}
                Dim appButton As New ToolStripMenuItem("Menu", ApplicationIcon)
                AddMenuItems(appButton, ApplicationButtonDropDownControl.ItemLinks)
                strip.Items.Add(appButton)
                Controls.Add(strip)
            End If
        End Sub

        Private Shared Sub AddMenuItems(parent As ToolStripMenuItem, links As IEnumerable(Of BarItem))
            For Each item As BarItem In links
                Dim menuItem As New ToolStripMenuItem(item.Caption) With {.Name = item.Name}
                If TypeOf item Is BarSubItem Then
                    Dim subLinks As New List(Of BarItem)
                    For Each link As LinkPersistInfo In CType(item, BarSubItem).LinksPersistInfo
                        subLinks.Add(link.Item)
                    Next
                    AddMenuItems(menuItem, subLinks)
                Else
                    Dim clicked As BarItem = item
                    AddHandler menuItem.Click, Sub() clicked.RaiseItemClick()
                End If
                parent.DropDownItems.Add(menuItem)
            Next
        End Sub
    End Class

    ''' <summary>Form base: the DevExpress appearance and background members map onto the plain form.</summary>
    Public Class RibbonForm
        Inherits Form
        Public ReadOnly Property Appearance As New Utils.AppearanceObject

        Public Property BackgroundImageStore As Image
            Get
                Return BackgroundImage
            End Get
            Set(value As Image)
                BackgroundImage = value
            End Set
        End Property

        Public Property BackgroundImageLayoutStore As ImageLayout
            Get
                Return BackgroundImageLayout
            End Get
            Set(value As ImageLayout)
                BackgroundImageLayout = value
            End Set
        End Property
    End Class
End Namespace
