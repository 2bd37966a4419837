' Stand-in for LORVAVEX.MINETRA.WinForms (the program's missing forms framework), written from its callers:
' the base forms. Their controls are made in the constructor, so a derived designer finds them built.
Imports System.ComponentModel
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon

''' <summary>Base of most screens: a ribbon on top, a client panel and a status bar with the form's
''' name, the user, the version and the program's message.</summary>
Public Class eBookGeneralRibbonForm
    Inherits RibbonForm

    ''' <summary>
    ''' The constructor creates this container first so the image collection can be built with it as
    ''' its owner.
    ''' </summary>
    Protected components As IContainer
    Protected bStart As Boolean = True
    Protected bEnableEvents As Boolean = True
    Public WithEvents RibbonControl As RibbonControl
    Public WithEvents RibbonStatusBar As RibbonStatusBar
    Public WithEvents ClientPanel As DevExpress.XtraEditors.PanelControl
    Public WithEvents GeneralSmallImageCollection As DevExpress.Utils.ImageCollection
    Public WithEvents RepositoryItemProgressBar1 As DevExpress.XtraEditors.Repository.RepositoryItemProgressBar
    Public WithEvents ProgressBarEditItem As BarEditItem
    Public WithEvents FormNameBarStaticItem As BarStaticItem
    Public WithEvents UserNameBarStaticItem As BarStaticItem
    Public WithEvents VersionBarStaticItem As BarStaticItem
    Public WithEvents ProgramMessageBarStaticItem As BarStaticItem
    Public WithEvents HelpBarButtonItem As BarButtonItem
    Public WithEvents ExitBarButtonItem As BarButtonItem

    ''' <summary>
    ''' An empty value hides the Help button at Load. A derived form must set it before Load for the
    ''' button to stay visible.
    ''' </summary>
    Public Property UrlDocumentation As String = ""
    Public Property AllowGenericDocumentation As Boolean

    ''' <summary>
    ''' The constructor builds every control, so a derived form's designer code finds them already
    ''' made. The order of the Controls.Add calls matters for docking: WinForms docks the control
    ''' added last first. RibbonControl therefore takes the top edge, RibbonStatusBar the bottom,
    ''' and ClientPanel, with Fill, gets the space left between them.
    ''' </summary>
    Public Sub New()
        components = New Container()
        RibbonControl = New RibbonControl With {.Name = "RibbonControl"}
        RibbonStatusBar = New RibbonStatusBar With {.Name = "RibbonStatusBar", .Ribbon = RibbonControl}
        ClientPanel = New DevExpress.XtraEditors.PanelControl With {.Name = "ClientPanel", .Dock = DockStyle.Fill}
        GeneralSmallImageCollection = New DevExpress.Utils.ImageCollection(components)
        RepositoryItemProgressBar1 = New DevExpress.XtraEditors.Repository.RepositoryItemProgressBar()
        ' Right alignment places the progress bar at the far end of the status bar, after the
        ' message item.
        ProgressBarEditItem = New BarEditItem With {.Edit = RepositoryItemProgressBar1, .Alignment = BarItemLinkAlignment.Right}
        FormNameBarStaticItem = New BarStaticItem With {.Caption = "FormName"}
        UserNameBarStaticItem = New BarStaticItem With {.Caption = "UserName"}
        VersionBarStaticItem = New BarStaticItem With {.Caption = "Version"}
        ' Spring sizing lets the message item take whatever width the other status items leave
        ' free, so long messages have room.
        ProgramMessageBarStaticItem = New BarStaticItem With {.Caption = "", .AutoSize = BarStaticItemSize.Spring}
        HelpBarButtonItem = New BarButtonItem With {.Caption = "Ayuda"}
        ExitBarButtonItem = New BarButtonItem With {.Caption = "Salir"}
        ' The items are registered with the ribbon before any link to them is added to the page
        ' header or the status bar.
        RibbonControl.Items.AddRange(New BarItem() {FormNameBarStaticItem, UserNameBarStaticItem, VersionBarStaticItem,
                                     ProgramMessageBarStaticItem, ProgressBarEditItem, HelpBarButtonItem, ExitBarButtonItem})
        ' The progress bar editor is registered in the ribbon's repository so that
        ' ProgressBarEditItem can use it.
        RibbonControl.RepositoryItems.Add(RepositoryItemProgressBar1)
        ' Help and Exit are shown only in the page header, never in the status bar.
        RibbonControl.PageHeaderItemLinks.Add(HelpBarButtonItem)
        RibbonControl.PageHeaderItemLinks.Add(ExitBarButtonItem)
        RibbonControl.StatusBar = RibbonStatusBar
        ' The links are added in this order, so the status bar shows name, user, version, message
        ' and progress from left to right.
        For Each item As BarItem In New BarItem() {FormNameBarStaticItem, UserNameBarStaticItem, VersionBarStaticItem, ProgramMessageBarStaticItem, ProgressBarEditItem}
            RibbonStatusBar.ItemLinks.Add(item)
        Next
        Controls.Add(ClientPanel)
        Controls.Add(RibbonStatusBar)
        Controls.Add(RibbonControl)
        ' These two assignments tie the RibbonForm to the ribbon and status bar built above.
        Ribbon = RibbonControl
        StatusBar = RibbonStatusBar
        ' KeyPreview lets the form's KeyDown handler see Escape even when a child control has the
        ' focus.
        KeyPreview = True
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(800, 560)
    End Sub

    ''' <summary>Shows a message in the status bar at once.</summary>
    Public Sub SetProgramMessage(ByVal message As String)
        ProgramMessageBarStaticItem.Caption = message
        ' Refresh repaints the status bar immediately, so the message shows even while a long
        ' synchronous task keeps the message loop from running.
        RibbonStatusBar.Refresh()
    End Sub

    ''' <summary>
    ''' The captions are set here rather than in the constructor because Name and UrlDocumentation
    ''' are set by the derived form after the base constructor has run. If no user is set, the
    ''' caption stays "UserName".
    ''' </summary>
    Private Sub eBookGeneralRibbonForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        VersionBarStaticItem.Caption = Application.ProductVersion
        If PROCNASA.[GLOBAL].gUsuario IsNot Nothing Then UserNameBarStaticItem.Caption = PROCNASA.[GLOBAL].gUsuario.Nombre
        FormNameBarStaticItem.Caption = Name
        If String.IsNullOrEmpty(UrlDocumentation) Then HelpBarButtonItem.Visibility = BarItemVisibility.Never
    End Sub

    Private Sub eBookGeneralRibbonForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Because KeyPreview is on, Escape closes the form from any focused control, just like
        ' Exit does.
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    Private Sub ExitBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ExitBarButtonItem.ItemClick
        Close()
    End Sub

    Private Sub HelpBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles HelpBarButtonItem.ItemClick
        ' The empty check is repeated here, so a click does nothing even if the button was made
        ' visible again.
        If Not String.IsNullOrEmpty(UrlDocumentation) Then Process.Start(UrlDocumentation)
    End Sub
End Class

''' <summary>Base of the program's main window: an MDI container under a ribbon, with a status bar.</summary>
Public Class MinetraMainMenuRibbonMDIForm
    Inherits RibbonForm

    Protected components As IContainer
    Protected bEnableEvents As Boolean = True
    Public WithEvents RibbonControl As RibbonControl
    Public WithEvents RibbonStatusBar As RibbonStatusBar
    Public WithEvents LargeImage As DevExpress.Utils.ImageCollection
    Public WithEvents SmallImageStatus As DevExpress.Utils.ImageCollection
    Public WithEvents MainApplicationMenu As ApplicationMenu
    Public WithEvents MainDefaultLookAndFeel As DevExpress.LookAndFeel.DefaultLookAndFeel
    Public WithEvents XtraMinetraToolBar1 As DevExpress.XtraEditors.PanelControl
    Public WithEvents UserNameBarStaticItem As BarStaticItem
    Public WithEvents VersionBarStaticItem As BarStaticItem
    Public WithEvents ProgramMessageBarStaticItem As BarStaticItem
    Public WithEvents ExitBarButtonItem As BarButtonItem
    Public ReadOnly Property Appearance As New DevExpress.Utils.AppearanceObject

    Public Sub New()
        components = New Container()
        ' This makes the form an MDI container, so its remaining client area hosts child windows.
        IsMdiContainer = True
        RibbonControl = New RibbonControl With {.Name = "RibbonControl"}
        RibbonStatusBar = New RibbonStatusBar With {.Name = "RibbonStatusBar", .Ribbon = RibbonControl}
        ' The image collections, application menu and look-and-feel component are all created with
        ' the shared container as their owner.
        LargeImage = New DevExpress.Utils.ImageCollection(components)
        SmallImageStatus = New DevExpress.Utils.ImageCollection(components)
        MainApplicationMenu = New ApplicationMenu(components)
        MainDefaultLookAndFeel = New DevExpress.LookAndFeel.DefaultLookAndFeel(components)
        ' The panel is docked right with zero width, so it takes no space until a caller widens
        ' it.
        XtraMinetraToolBar1 = New DevExpress.XtraEditors.PanelControl With {.Name = "XtraMinetraToolBar1", .Dock = DockStyle.Right, .Width = 0}
        UserNameBarStaticItem = New BarStaticItem With {.Caption = "UserName"}
        VersionBarStaticItem = New BarStaticItem With {.Caption = "Version"}
        ProgramMessageBarStaticItem = New BarStaticItem With {.Caption = "", .AutoSize = BarStaticItemSize.Spring}
        ExitBarButtonItem = New BarButtonItem With {.Caption = "Salir"}
        RibbonControl.PageHeaderItemLinks.Add(ExitBarButtonItem)
        RibbonControl.StatusBar = RibbonStatusBar
        RibbonStatusBar.ItemLinks.Add(UserNameBarStaticItem)
        RibbonStatusBar.ItemLinks.Add(VersionBarStaticItem)
        RibbonStatusBar.ItemLinks.Add(ProgramMessageBarStaticItem)
        ' The ribbon is added last, so it docks first at the top. The status bar then takes the
        ' bottom and the panel the right, and the MDI area fills what remains.
        Controls.Add(XtraMinetraToolBar1)
        Controls.Add(RibbonStatusBar)
        Controls.Add(RibbonControl)
        Ribbon = RibbonControl
        StatusBar = RibbonStatusBar
        ' The main window opens maximized, without the fixed size used by eBookGeneralRibbonForm.
        WindowState = FormWindowState.Maximized
    End Sub

    ''' <summary>Shows a message in the status bar at once.</summary>
    Public Sub SetProgramMessage(ByVal message As String)
        ProgramMessageBarStaticItem.Caption = message
        RibbonStatusBar.Refresh()
    End Sub

    ''' <summary>
    ''' Unlike eBookGeneralRibbonForm, this form sets only the version and user captions, since it
    ''' has no form-name item or Help button.
    ''' </summary>
    Private Sub MinetraMainMenuRibbonMDIForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        VersionBarStaticItem.Caption = Application.ProductVersion
        If PROCNASA.[GLOBAL].gUsuario IsNot Nothing Then UserNameBarStaticItem.Caption = PROCNASA.[GLOBAL].gUsuario.Nombre
    End Sub

    Private Sub ExitBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ExitBarButtonItem.ItemClick
        Close()
    End Sub
End Class
