' Builds the application's "Go" navigation: a tree of named areas, each optionally owning a form
' panel, mirrored into a main-menu branch. GoHelper owns the root area and the menu, and routes
' every navigation request through SwitchToArea. A request can name an Area directly, give a
' MenuArea path of names, or give an enum value that DefaultAreas turns into such a path. Showing
' an area hides every panel in the tree first, then shows the target's panel and sets the input
' panel's visibility. The tree can be edited by other helpers, but the menu only reflects those
' edits after UpdateAreas is called.
Imports System.Windows.Forms
Imports DalbeBex.Util.SIP

Namespace UIHelpers.Go

''' <summary>
''' A path of names, one node per tree level. The chain starts at the root name "Go", and GetArea
''' matches each node against an Area's Name.
''' </summary>
Public Class MenuArea

  Public Child As MenuArea
  Public Name As String

  Sub New()

  End Sub

  Sub New(TheName As String)
    MyBase.New()
    Name = TheName
  End Sub

End Class

Public Class GoHelper

  ''' <summary>
  ''' The menu's top-level item. It is attached once in the constructor, and UpdateMenu rebuilds its
  ''' children in place.
  ''' </summary>
  Private MyGoMenu As New MenuItem
  ''' <summary>
  ''' The root of the area tree. It is public because the Home helper reads and replaces its
  ''' sub-areas directly.
  ''' </summary>
  Public MyGoArea As Area

  Sub New()
    MyBase.new()
    FormMain.FormInstance.MainMenu1.MenuItems.Add(MyGoMenu)

    ' The menu is built only after the tree exists, since UpdateMenu reads the tree's names.
    MyGoArea = DefaultAreas.GetDefaultAreas()
    UpdateMenu(MyGoArea, MyGoMenu)
  End Sub

  ''' <summary>
  ''' Mirrors the Area tree into menu items. Existing items are cleared first, so calling it again
  ''' replaces the menu instead of appending to it. Every item, branch or leaf, gets the click
  ''' handler and its area as Tag.
  ''' </summary>
  Private Sub UpdateMenu(GoArea As Area, TheMenuItem As MenuItem)
    TheMenuItem.Text = GoArea.Name
    TheMenuItem.MenuItems.Clear()
    For i As Integer = 0 To GoArea.SubAreas.Count - 1
      Dim MI As New MenuItem
      AddHandler MI.Click, AddressOf MenuItem_Click
      MI.Tag = GoArea.SubAreas(i)
      TheMenuItem.MenuItems.Add(MI)
      UpdateMenu(DirectCast(GoArea.SubAreas(i), Area), MI)
    Next
  End Sub

  Private Sub MenuItem_Click(s As Object, e As System.EventArgs)
    ' Each item holds its own area: sibling searches may share a name.
    SwitchToArea(DirectCast(DirectCast(s, MenuItem).Tag, Area))
  End Sub

  ''' <summary>
  ''' The path is resolved by name. At each level the first sub-area with a matching name is taken.
  ''' </summary>
  Public Sub SwitchToArea(TheMenuArea As MenuArea)
    Dim Area = GetArea(TheMenuArea)
    SwitchToArea(Area)
  End Sub

  Public Sub SwitchToArea(TheArea As Area)
    Dim ar As Area = TheArea
    ' Exit has no panel, so it is matched by full name before the panel search below. Declining
    ' the confirmation leaves the current view unchanged.
    Select Case ar.FullName
      Case DefaultAreas.ExitFullName
        Dim Result As MsgBoxResult = MsgBox("Are you sure that you want to exit?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "DalbeBex Pro")
        If Result = MsgBoxResult.Yes Then FormMain.FormInstance.Quit()
        Return
    End Select

    ' Descends through first sub-areas until one has a panel. For example, Settings has no panel,
    ' so Settings/Network is shown. A panelless leaf returns early, and the current panel stays
    ' visible.
    Do Until ar.Panel Is Nothing = False
      If ar.SubAreas.Count = 0 Then Return
      ar = DirectCast(ar.SubAreas(0), Area)
    Loop

    ' Every panel in the tree is hidden before the target is shown, so only one panel remains
    ' visible.
    HidePanels(MyGoArea, ar.Panel)
    ar.Panel.Show()
    ar.Panel.BringToFront()

    ' SIP
    If ar.ShowSIP = True Then
      ' ShowSIP is read from the area reached after descending. Choosing Search therefore shows
      ' the input panel, because New Search has ShowSIP set.
      SIP.Show()
    Else
      SIP.Hide()
    End If

  End Sub

  Public Sub SwitchToArea(TheArea As DefaultAreas.Areas)
    ' The enum is expanded to a two-level path, and the descent above picks the panel. For
    ' example, Transfers leads to the Downloads panel.
    SwitchToArea(DefaultAreas.GetMenuArea(TheArea))
  End Sub

  ''' <summary>
  ''' Recursively hides the panel of every area in the tree.
  ''' </summary>
  Private Sub HidePanels(TheArea As Area, ExceptionPanel As Panel)
    If TheArea.Panel Is Nothing = False Then TheArea.Panel.Hide()
    For i As Integer = 0 To TheArea.SubAreas.Count - 1
      HidePanels(DirectCast(TheArea.SubAreas(i), Area), ExceptionPanel)
    Next
  End Sub

  Public Sub Resize()
    ResizeArea(MyGoArea)
  End Sub

  ''' <summary>
  ''' Places each panel at the origin, sized to the full form. The walk is recursive, so panels on
  ''' deeper levels are also covered.
  ''' </summary>
  Private Sub ResizeArea(TheArea As Area)
    If TheArea.Panel Is Nothing = False Then
      TheArea.Panel.Top = 0
      TheArea.Panel.Left = 0
      TheArea.Panel.Width = FormMain.FormInstance.Width
      TheArea.Panel.Height = FormMain.FormInstance.Height
    End If
    For i As Integer = 0 To TheArea.SubAreas.Count - 1
      ResizeArea(DirectCast(TheArea.SubAreas(i), Area))
    Next
  End Sub

  ''' <summary>
  ''' Walks the tree and the path in step. For Go→Transfers→Downloads: the root matches "Go", then
  ''' the Transfers sub-area is found, and recursion returns Downloads once the path has no child
  ''' left. If a name is found nowhere, the result is Nothing.
  ''' </summary>
  Private Function GetArea(MenuArea As MenuArea, Optional LastArea As Area = Nothing) As Area
    If LastArea Is Nothing Then LastArea = MyGoArea
    If MenuArea.Child Is Nothing And LastArea.Name = MenuArea.Name Then Return LastArea
    MenuArea = MenuArea.Child
    For i As Integer = 0 To LastArea.SubAreas.Count - 1
      If MenuArea.Name = DirectCast(LastArea.SubAreas(i), Area).Name Then Return GetArea(MenuArea, DirectCast(LastArea.SubAreas(i), Area))
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Call after editing the tree from outside, so the menu matches it again.
  ''' </summary>
  Public Sub UpdateAreas()
    UpdateMenu(MyGoArea, MyGoMenu)
  End Sub

End Class

Public Class DefaultAreas

  Public Enum Areas As Integer
    Home
    Search
    Transfers
    Settings
    Library
    Network
  End Enum

  ''' <summary>
  ''' Sub-area order matters to the Home helper, which reads Home at index 0 and Search at index 1.
  ''' When the welcome screen is shown, Home's sub-areas are Welcome at index 0 and Summary at index
  ''' 1.
  ''' </summary>
  Public Shared Function GetDefaultAreas() As Area
    Dim TheGoArea As New Area("Go")

    Dim TheArea As Area

    ' When the welcome setting is true, Home becomes a branch of Welcome and Summary. Otherwise
    ' Home owns the summary panel directly.
    If Boolean.Parse(Core.SettingsService.ReadWrite("Welcome.Show", Nothing)) Then
      TheArea = TheGoArea.AddSubArea("Home")
      TheArea.AddSubArea("Welcome", FormMain.FormInstance.PanelWelcome)
      TheArea.AddSubArea("Summary", FormMain.FormInstance.PanelHome)
    Else
      TheArea = TheGoArea.AddSubArea("Home", FormMain.FormInstance.PanelHome)
    End If

    TheArea = TheGoArea.AddSubArea("Search")
    TheArea.AddSubArea("New Search", FormMain.FormInstance.PanelSearch).ShowSIP = True

    TheArea = TheGoArea.AddSubArea("Transfers")
    TheArea.AddSubArea("Downloads", FormMain.FormInstance.PanelDownloads)
    TheArea.AddSubArea("Uploads", FormMain.FormInstance.PanelUploads)

    TheArea = TheGoArea.AddSubArea("Settings")
    TheArea.AddSubArea("Network", FormMain.FormInstance.PanelSettingsNetwork)
    TheArea.AddSubArea("Transfers", FormMain.FormInstance.PanelSettingsTransfer)
    TheArea.AddSubArea("Debug", FormMain.FormInstance.PanelSettingsDebug)

    TheGoArea.AddSubArea("Library", FormMain.FormInstance.PanelLibraryFiles)

    TheArea = TheGoArea.AddSubArea("Network")
    TheArea.AddSubArea("Home", FormMain.FormInstance.PanelNetworkHome)
    TheArea.AddSubArea("Neighbors", FormMain.FormInstance.PanelNetworkNeighbors)
    TheArea.AddSubArea("Discovery", FormMain.FormInstance.PanelNetworkDiscovery)
    TheArea.AddSubArea("Hub Cache", FormMain.FormInstance.PanelNetworkHubCache)
    TheArea.AddSubArea("Console", FormMain.FormInstance.PanelConsole)

    TheGoArea.AddSubArea("Exit")

    Return TheGoArea
  End Function

  ''' <summary>
  ''' The root's "/Go" plus the Exit sub-area's name.
  ''' </summary>
  Public Const ExitFullName As String = "/Go/Exit"

  Public Shared Function GetMenuArea(TheArea As Areas) As MenuArea
    Dim MenuArea As New MenuArea("Go")
    Select Case TheArea
      Case Areas.Home
        MenuArea.Child = New MenuArea("Home")
        Return MenuArea
      Case Areas.Search
        MenuArea.Child = New MenuArea("Search")
        Return MenuArea
      Case Areas.Library
        MenuArea.Child = New MenuArea("Library")
        Return MenuArea
      Case Areas.Transfers
        MenuArea.Child = New MenuArea("Transfers")
        Return MenuArea
      Case Areas.Settings
        MenuArea.Child = New MenuArea("Settings")
        Return MenuArea
      Case Areas.Network
        MenuArea.Child = New MenuArea("Network")
        Return MenuArea
    End Select
    ' Reached only for values outside the enum's six members.
    Return Nothing
  End Function

End Class

''' <summary>
''' A node of the navigation tree. Name is used for path matching, and FullName is used for
''' identity.
''' </summary>
Public Class Area

  Public Parent As Area
  Public ReadOnly Name As String
  ''' <summary>
  ''' Built from the parent's FullName, so New Search under Search under Go becomes "/Go/Search/New
  ''' Search". The parentless constructors give "/Name".
  ''' </summary>
  Public ReadOnly FullName As String
  Public ReadOnly Panel As Panel
  ''' <summary>
  ''' An untyped list of Area nodes, so callers cast each entry.
  ''' </summary>
  Public SubAreas As New ArrayList(8)
  Public ShowSIP As Boolean

  Sub New(TheName As String)
    MyBase.New()
    FullName = "/" & TheName
    Name = TheName
  End Sub

  Sub New(TheName As String, ThePanel As Panel)
    MyBase.New()
    FullName = "/" & TheName
    Name = TheName
    Panel = ThePanel
  End Sub

  Sub New(TheName As String, ThePanel As Panel, TheParent As Area)
    MyBase.New()
    Parent = TheParent
    FullName = TheParent.FullName & "/" & TheName
    Name = TheName
    Panel = ThePanel
  End Sub

  Public Function AddSubArea(TheName As String, Optional ThePanel As Panel = Nothing) As Area
    ' The child gets this area as parent and a full name derived from it. The child is returned so
    ' callers can chain further sub-areas or set ShowSIP.
    Dim Area As New Area(TheName, ThePanel, Me)
    SubAreas.Add(Area)
    Return Area
  End Function

  ''' <summary>
  ''' Removes only the first entry with that full name, and does nothing if there is none.
  ''' </summary>
  Public Sub RemoveSubArea(TheFullName As String)
    For i As Integer = 0 To SubAreas.Count - 1
      If DirectCast(SubAreas(i), Area).FullName = TheFullName Then
        SubAreas.RemoveAt(i)
        Exit Sub
      End If
    Next
  End Sub

End Class

End Namespace
