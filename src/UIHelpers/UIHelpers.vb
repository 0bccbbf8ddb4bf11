' Builds and lays out controls on three tabs of the main form and keeps them in step with the
' network, library and hub cache services. Network adds a clickable firewalled label whose click
' lets the user set the UDP reachability flag by hand and stop relay pinging. Library mirrors the
' library's folder set into a combo box through a FolderDispatcher, and attaches a new
' FileDispatcher to the file list each time the selected folder changes. HubCache adds counter
' labels, clear buttons and an expiry slider, and polls the hub cache service every two seconds.
' Each class reads its controls from FormMain.FormInstance when it is created, so the form must
' exist first; each Resize places controls relative to ones it has already positioned, so the
' order of its statements matters.
Imports DalbeBex.Library
Imports DalbeBex.Library.ThreadHelpers.General
Imports DalbeBex.Library.Dispatchers

Namespace UIHelpers

    ''' <summary>
    ''' Contains the Network tab specific UI helpers
    ''' </summary>
    Public Class Network

        ''' <summary>
        ''' The form is fetched once when the instance is created, so this class must be constructed
        ''' after FormMain.FormInstance is set.
        ''' </summary>
        Private MyForm As FormMain = FormMain.FormInstance

        ''' <summary>
        ''' Created at runtime rather than in the designer; its text-click event passes the
        ''' displayed text to LabelFirewalled_TextClick.
        ''' </summary>
        Private LabelFirewalled As Controls.Label

        ''' <summary>
        ''' Gives the value label the same font as its description label and wires the click
        ''' handler; Resize must run afterwards to give it a size and position.
        ''' </summary>
        Public Sub New()
            With MyForm
                LabelFirewalled = New Controls.Label
                LabelFirewalled.Font = .LabelNetworkHomeFirewalledDesc.Font
                MyForm.PanelNetworkHome.Controls.Add(LabelFirewalled)
                AddHandler LabelFirewalled.OnTextClicked, AddressOf LabelFirewalled_TextClick
            End With
        End Sub

        ''' <summary>
        ''' Sets the firewalled display to text and regard the color appropriately
        ''' </summary>
        ''' <param name="State">Contains the display text</param>
        Public Sub SetFirewalled(ByVal State As String)
            ' Both branches write the same underscored text; only the description label's colour
            ' depends on the state. It is red when the text starts with "Yes" and green for
            ' anything else, including an empty string.
            If State.StartsWith("Yes") Then
                LabelFirewalled.Text = "_" & State & "_"
                MyForm.LabelNetworkHomeFirewalledDesc.ForeColor = Color.Red
            Else
                LabelFirewalled.Text = "_" & State & "_"
                MyForm.LabelNetworkHomeFirewalledDesc.ForeColor = Color.Green
            End If

        End Sub

        ''' <summary>
        ''' Sets the resize layout of all components in the network home tab
        ''' </summary>
        Public Sub Resize()

            ' Inside this block an unqualified .Width is the form's width, not the panel's.
            With MyForm

                .LabelNetworkHome.Location = New Point(Scale.X(4), Scale.Y(4))
                .LabelNetworkHome.Size = New Size(Scale.X(200), Scale.Y(16))

                .LabelNeighbors.Location = New Point(Scale.X(4), Scale.Y(4))
                .LabelNeighbors.Size = New Size(Scale.X(92), Scale.Y(20))
                ' The top group flows downward: each Top is the Bottom of the control above plus a
                ' gap, so these lines must keep their order.
                .ButtonConnect.Location = New Point(Scale.X(5), .LabelNeighbors.Bottom + Scale.Y(3))
                .ButtonConnect.Size = New Size(Scale.X(75), Scale.Y(20))

                .LabelNetworkHomeDesc.Location = New Point(Scale.X(5), .ButtonConnect.Bottom + Scale.Y(5))
                .LabelNetworkHomeDesc.Size = New Size(.PanelNetworkHome.Width - Scale.X(10), Scale.Y(70))

                ' The bottom group is built upward from the panel's lower edge; the size is set
                ' before the location because the location reads the label's own Height.
                .LabelNetworkHomeIPDesc.Size = New Size(Scale.X(68), Scale.Y(16))
                .LabelNetworkHomeIPDesc.Location = New Point(Scale.X(5), .PanelNetworkHome.Height - .LabelNetworkHomeIPDesc.Height - Scale.Y(5))

                .LabelNetworkHomeFirewalledDesc.Size = New Size(Scale.X(68), Scale.Y(16))
                ' Placed 10 scaled units above the IP description, so the firewalled row sits
                ' directly over the IP row.
                .LabelNetworkHomeFirewalledDesc.Location = New Point(Scale.X(5), .LabelNetworkHomeIPDesc.Top - .LabelNetworkHomeFirewalledDesc.Height - Scale.Y(10))

                ' Each value label sits right of its description and shares its Top; its width is
                ' the form width minus the description width minus 15 scaled units.
                .LabelNetworkHomeIP.Size = New Size(.Width - .LabelNetworkHomeIPDesc.Width - Scale.X(15), Scale.Y(16))
                .LabelNetworkHomeIP.Location = New Point(.LabelNetworkHomeIPDesc.Right + Scale.X(5), .LabelNetworkHomeIPDesc.Top)

                LabelFirewalled.Size = New Size(.Width - .LabelNetworkHomeFirewalledDesc.Width - Scale.X(15), Scale.Y(16))
                LabelFirewalled.Location = New Point(.LabelNetworkHomeFirewalledDesc.Right + Scale.X(5), .LabelNetworkHomeFirewalledDesc.Top)

            End With
        End Sub

        ''' <summary>
        ''' Text starting with "Yes" means the state is shown as firewalled, so the user is offered
        ''' the opposite; any other text offers to switch firewalled on.
        ''' </summary>
        Private Sub LabelFirewalled_TextClick(ByVal S As Controls.Label, ByVal Text As String, ByVal Index As Integer)

            If Text.StartsWith("Yes") Then
                If MsgBox("Are you sure that you want to set your firewalled status to False. This will disable the auto-detection for the remainder of this session?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, "DalbeBex Pro") = MsgBoxResult.Yes Then
                    ' Either answer stops relay pinging, so auto-detection no longer overrides the
                    ' manual choice, and CanGetUDP takes the chosen state. The label is not
                    ' changed here; it changes on the next SetFirewalled call.
                    NetworkCore.NetworkMaintenance.ShouldPingRelay = False
                    NetworkCore.CanGetUDP = True
                End If
            Else
                If MsgBox("Are you sure that you want to set your firewalled status to True. This will disable the auto-detection for the remainder of this session?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, "DalbeBex Pro") = MsgBoxResult.Yes Then
                    NetworkCore.NetworkMaintenance.ShouldPingRelay = False
                    NetworkCore.CanGetUDP = False
                End If
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Contains the Library tab specific UI helpers
    ''' </summary>
    Public Class Library

        ''' <summary>
        ''' Receives add, remove and change notifications for the library's folder set; all three
        ''' are routed into FolderChanged.
        ''' </summary>
        Private MyFolderDispatcher As FolderDispatcher

        ''' <summary>
        ''' These fields capture the form's controls when the instance is created, so the form must
        ''' already exist.
        ''' </summary>
        Private MyFolderComboBox As ComboBox = FormMain.FormInstance.ComboBoxLibFolders
        Private MyFileList As Controls.AdvListView.AdvListView3 = FormMain.FormInstance.ListLibFiles
        Private MyFreeSpace As Label = FormMain.FormInstance.LabelFreeSpace

        ''' <summary>
        ''' The folder whose files are shown, kept so it can be unregistered before another is
        ''' shown. It stays Nothing until ChangeFolder first handles an index of 1 or more.
        ''' </summary>
        Private MyCurrentFolder As Folder

#Region "Init"

        ''' <summary>
        ''' Creates the Dispatcher and registers
        ''' </summary>
        Public Sub New()

            ' The three callbacks are fixed in the constructor; Register(LibraryService) then ties
            ' the dispatcher to the library.
            MyFolderDispatcher = New FolderDispatcher(AddressOf FolderAdded, _
                                                      AddressOf FolderRemoved, _
                                                      AddressOf FolderChanged)
            MyFolderDispatcher.Register(LibraryService)

        End Sub

        ''' <summary>
        ''' Adds and removes need no separate handling, because every notification rebuilds the
        ''' whole list from the dispatcher's current array.
        ''' </summary>
        Private Sub FolderAdded(ByVal sender As Object, ByVal e As EventArgs)
            FolderChanged(sender, e)
        End Sub

        Private Sub FolderRemoved(ByVal sender As Object, ByVal e As EventArgs)
            FolderChanged(sender, e)
        End Sub

        Private Sub FolderChanged(ByVal sender As Object, ByVal e As EventArgs)

            ' Takes the item at the dispatcher's WhichItem position and casts it to Folder();
            ' DirectCast throws InvalidCastException if that item is anything else.
            Dim TheFolders As Folder() = DirectCast(MyFolderDispatcher.GetItemAt(MyFolderDispatcher.WhichItem), Folder())
            ReloadFolderList(TheFolders)

        End Sub

#End Region

#Region "Folder Refresh"

        Private Sub ReloadFolderList(ByVal TheFolders As Folder())

            ' The folder being browsed stays selected when it is still listed (a change of free
            ' space reloads the list too).
            Dim SelectedFolder As Object = MyFolderComboBox.SelectedItem

            ' Clearing and refilling replaces every entry, so after the fixed first item the
            ' entries are the MyFolder values in array order.
            MyFolderComboBox.Items.Clear()
            MyFolderComboBox.Items.Add("Add New Folder...")

            For i As Integer = 0 To TheFolders.Length - 1
                MyFolderComboBox.Items.Add(TheFolders(i).MyFolder)
            Next

            ' Index 0 is always the "Add New Folder..." entry, so index 1 is the first real
            ' folder. ChangeFolder and RemoveSelectedShare treat index 1 as the download folder,
            ' so the first Folder in the array must be that folder. Otherwise the list starts
            ' at the download folder.
            Dim Index As Integer = -1
            If SelectedFolder IsNot Nothing Then Index = MyFolderComboBox.Items.IndexOf(SelectedFolder)
            ' Index > 1 restores a folder other than the download folder, even if it moved (at 3
            ' before a removal, it is found and selected at 2). Index 1 or -1 (not found) falls
            ' back to the download folder when any folder is listed, and to no selection when the
            ' array is empty.
            If Index > 1 Then
                MyFolderComboBox.SelectedIndex = Index
            ElseIf MyFolderComboBox.Items.Count > 1 Then
                MyFolderComboBox.SelectedIndex = 1
            Else
                MyFolderComboBox.SelectedIndex = -1
            End If

            ' Called directly so the file list and free-space label are rebuilt for whatever is
            ' now selected.
            ChangeFolder(Me, New EventArgs)

        End Sub

#End Region

        ''' <summary>
        ''' Changes the folder viewed to the selected item in the combobox
        ''' </summary>
        Public Sub ChangeFolder(ByVal s As Object, ByVal e As EventArgs)

            ' Index -1 does nothing, 0 runs the add-folder dialog, and 1 or more shows that
            ' folder's files.
            Dim TheFolderComboBox As ComboBox = FormMain.FormInstance.ComboBoxLibFolders

            If TheFolderComboBox.SelectedIndex <> -1 Then
                If TheFolderComboBox.SelectedIndex = 0 Then

                    MsgBox("WARNING: All files in the library are publicly shared on the network!", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "DalbeBex Pro")

                    Dim Dlg As New InputDialog
                    Dlg.Text = "\"
                    Dlg.Title = "Add Folder"
                    Dlg.Description = "Add a Folder"

                    ' Cancel or empty text puts the selection back on the download folder, or on
                    ' none, and leaves without adding anything.
                    Dim Res As DialogResult = Dlg.ShowDialog()

                    Dim NewFolder As String = Dlg.Text

                    If NewFolder = "" Or Res = DialogResult.Cancel Then
                        If MyFolderComboBox.Items.Count > 1 Then
                            MyFolderComboBox.SelectedIndex = 1
                        Else
                            MyFolderComboBox.SelectedIndex = -1
                        End If
                        Exit Sub
                    End If

                    ' A trailing backslash, or this system's separator, is dropped unless the path
                    ' is only that. For example, "\Storage Card\Music\" becomes "\Storage Card\Music".
                    ' Mid is 1-based, so Mid(s, s.Length, 1) is the last character.
                    If (Mid(NewFolder, NewFolder.Length, 1) = "\" Or Mid(NewFolder, NewFolder.Length, 1) = IO.Path.DirectorySeparatorChar) And Not NewFolder.Length = 1 Then
                        NewFolder = Mid(NewFolder, 1, NewFolder.Length - 1)
                    End If

                    ' A missing folder is created only with the user's consent; declining restores
                    ' the selection the same way.
                    If Not IO.Directory.Exists(NewFolder) Then
                        If MsgBox("That folder does not exist, would you like to create it?", MsgBoxStyle.YesNo, "DalbeBex Pro") = MsgBoxResult.Yes Then
                            IO.Directory.CreateDirectory(NewFolder)
                        Else
                            If MyFolderComboBox.Items.Count > 1 Then
                                MyFolderComboBox.SelectedIndex = 1
                            Else
                                MyFolderComboBox.SelectedIndex = -1
                            End If
                            Exit Sub
                        End If
                    End If

                    ' The chosen folder is added first; its sub-folders are offered only when
                    ' GetDirectories finds at least one.
                    LibraryService.AddFolder(NewFolder)

                    Dim sFolders() As String = IO.Directory.GetDirectories(NewFolder)
                    If sFolders.Length > 0 Then
                        If MsgBox("Would you like to add all sub-folders under this path too?", MsgBoxStyle.YesNo, "DalbeBex Pro") = MsgBoxResult.Yes Then
                            AddSubFolders(sFolders)
                        End If
                    End If

                Else

                    ' The previous folder is unregistered before the new one is registered, so the
                    ' list is tied to one folder at a time.
                    If MyCurrentFolder IsNot Nothing Then
                        MyCurrentFolder.UnRegister()
                    End If

                    Dim MyNewFolder As Folder

                    ' Index 1 is resolved through GetDownloadFolder rather than by name; every
                    ' other index is looked up by the path string shown in the combo box.
                    Select Case TheFolderComboBox.SelectedIndex
                        Case 1
                            MyNewFolder = LibraryService.GetDownloadFolder
                        Case Else
                            MyNewFolder = LibraryService.GetFolder(DirectCast(TheFolderComboBox.SelectedItem, String))
                    End Select

                    ' A new FileDispatcher is built on each change, forwarding file add, remove
                    ' and change notifications to the list's own handlers.
                    Dim NewFileListDispatcher As New FileDispatcher(AddressOf MyFileList.ItemAdded, _
                                                                    AddressOf MyFileList.ItemRemoved, _
                                                                    AddressOf MyFileList.ItemChanged)

                    ' The list is cleared and attached to the dispatcher before the dispatcher is
                    ' registered with the folder, so what the folder reports lands in an emptied
                    ' list.
                    MyFileList.Clear()
                    MyFileList.Register(NewFileListDispatcher)
                    NewFileListDispatcher.Register(MyNewFolder)

                    MyCurrentFolder = MyNewFolder

                    MyFreeSpace.Text = "Free Space: " & MyNewFolder.MyFreeSpaceStr
                    ' The threshold is 5 × 1024 × 1024 = 5,242,880 in the units of MyFreeSpace;
                    ' 5,242,879 shows red, while 5,242,880 stays black.
                    If MyNewFolder.MyFreeSpace < (5 * 1024 * 1024) Then
                        MyFreeSpace.ForeColor = Color.Red
                    Else
                        MyFreeSpace.ForeColor = Color.Black
                    End If

                End If
            End If

        End Sub

        ''' <summary>
        ''' Works depth first: each folder is added, then its children recursively, before the next
        ''' sibling. For A containing A\B (which holds A\B\C) and A\D, the order is B, C, D. Each
        ''' branch ends at a folder whose GetDirectories returns an empty array.
        ''' </summary>
        Private Sub AddSubFolders(ByVal Folders() As String)

            For i As Integer = 0 To Folders.Length - 1
                LibraryService.AddFolder(Folders(i))
                Dim sFolders() As String = IO.Directory.GetDirectories(Folders(i))
                AddSubFolders(sFolders)
            Next

        End Sub

        ''' <summary>
        ''' Removes the currently selected share from the library
        ''' </summary>
        Public Sub RemoveSelectedShare()

            Dim MyFolderComboBox As ComboBox = FormMain.FormInstance.ComboBoxLibFolders

            ' Index 0 is the add entry and index 1 the download folder, and neither can be
            ' removed. Index -1 falls to Case Else, where SelectedItem is Nothing and nothing is
            ' removed.
            Select Case MyFolderComboBox.SelectedIndex
                Case 0
                    MsgBox("Please select a folder to remove.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "DalbeBex Pro")
                    Exit Sub
                Case 1
                    MsgBox("The download folder cannot be removed from the library.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "DalbeBex Pro")
                    Exit Sub
                Case Else

                    Dim SelectedFolder As String = DirectCast(MyFolderComboBox.SelectedItem, String)

                    If Not SelectedFolder Is Nothing Then
                        LibraryService.RemoveFolder(SelectedFolder)
                    End If

                    ' After a removal the view moves to the download folder and the file list is
                    ' rebuilt.
                    If MyFolderComboBox.Items.Count > 1 Then
                        MyFolderComboBox.SelectedIndex = 1
                        ChangeFolder(Me, New EventArgs)
                    End If

            End Select

        End Sub

#Region "FileList Props"

        ''' <summary>
        ''' Shows a summary of the first selected file only; it does nothing with no selection, an
        ''' empty name, or a name the current folder does not find.
        ''' </summary>
        Public Sub PropertiesClicked(ByVal sender As Object, ByVal e As EventArgs)

            If MyFileList.SelectedItemsCount = 0 Then Exit Sub

            Dim FileName As String = MyFileList.SelectedItems(0)
            If FileName = "" Then Exit Sub

            Dim TheFile As File = MyCurrentFolder.GetFile(FileName)
            If TheFile Is Nothing Then Exit Sub

            Dim tmpSHA1 As URN = TheFile.SHA1
            Dim tmpTTR As URN = TheFile.TTR

            Dim Msg As String
            Msg = TheFile.FileName & vbCrLf & _
                  "Size: " & CStr(TheFile.Size) & vbCrLf & _
                  "Date: " & TheFile.FileDate.ToString & vbCrLf & _
                  "Schema: " & TheFile.Schema.SchemaType

            ' Hash lines are added only for URNs the file has, so a file without a SHA1 shows just
            ' name, size, date and schema.
            If Not tmpSHA1 Is Nothing Then _
                Msg &= vbCrLf & "SHA1: " & tmpSHA1.ToString
            If Not tmpTTR Is Nothing Then _
                Msg &= vbCrLf & "TTR: " & tmpTTR.ToString

            MsgBox(Msg, MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "DalbeBex Pro")

        End Sub

        ''' <summary>
        ''' Runs the selected file
        ''' </summary>
        Public Sub OpenClicked(ByVal sender As Object, ByVal e As EventArgs)

            If MyFileList.SelectedItemsCount = 0 Then Exit Sub

            Dim FileName As String = DirectCast(MyFileList.SelectedItems(0), String)
            If FileName = "" Then Exit Sub

            Dim TheFile As File = MyCurrentFolder.GetFile(FileName)
            If TheFile Is Nothing Then Exit Sub

            ' A return of 0 from ShellExecute is reported as a failure; any other value is taken
            ' as success.
            If Util.Process.Process.ShellExecute(TheFile.FullPath) = 0 Then
                MsgBox("Cannot open " & TheFile.FileName, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "DalbeBex Pro")
            End If

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Contains the HubCache tab specific UI helpers
    ''' </summary>
    Public Class HubCache

        ''' <summary>
        ''' Its 2000 ms tick refreshes the counters. It is enabled in the constructor and not
        ''' stopped anywhere in this class.
        ''' </summary>
        Private T As New Timer

        Private MyForm As FormMain = FormMain.FormInstance

        ''' <summary>
        ''' These fields are WithEvents, so their Handles clauses bind as soon as the constructor
        ''' assigns them.
        ''' </summary>
        Private WithEvents MyHelp As Controls.AdvButton

        Private HubCount As Controls.Label
        Private HubExpireCount As Controls.Label
        Private HubRemoveCount As Controls.Label
        Private ConCacheCount As Controls.Label

        Private WithEvents ClearHubs As Controls.AdvButton
        Private WithEvents ClearConCache As Controls.AdvButton

        Private WithEvents ExpireTimeout As TrackBar
        Private ExpireTimeoutVal As Controls.Label

        Public Sub New()

            MyHelp = New Controls.AdvButton
            MyHelp.Text = "?"
            MyForm.PanelNetworkHubCache.Controls.Add(MyHelp)

            HubCount = New Controls.Label
            MyForm.PanelNetworkHubCache.Controls.Add(HubCount)

            HubExpireCount = New Controls.Label
            MyForm.PanelNetworkHubCache.Controls.Add(HubExpireCount)

            HubRemoveCount = New Controls.Label
            MyForm.PanelNetworkHubCache.Controls.Add(HubRemoveCount)

            ConCacheCount = New Controls.Label
            MyForm.PanelNetworkHubCache.Controls.Add(ConCacheCount)

            ClearHubs = New Controls.AdvButton
            ClearHubs.Text = "Clear Hub Cache"
            MyForm.PanelNetworkHubCache.Controls.Add(ClearHubs)

            ClearConCache = New Controls.AdvButton
            ClearConCache.Text = "Clear Connection Cache"
            MyForm.PanelNetworkHubCache.Controls.Add(ClearConCache)

            ExpireTimeoutVal = New Controls.Label
            MyForm.PanelNetworkHubCache.Controls.Add(ExpireTimeoutVal)

            ' The slider covers 2 to 120 minutes, with steps of 1 and 10.
            ExpireTimeout = New TrackBar
            ExpireTimeout.Minimum = 2
            ExpireTimeout.Maximum = 120
            ExpireTimeout.LargeChange = 10
            ExpireTimeout.SmallChange = 1
            ' This raises ValueChanged when the value differs from the current one (2 once Minimum
            ' is set), which writes it back to the service and fills ExpireTimeoutVal. CInt
            ' rounds, and a result outside 2–120 throws ArgumentOutOfRangeException.
            ExpireTimeout.Value = CInt(NetworkCore.HubCacheService.ExpireTimeoutMinutes)
            MyForm.PanelNetworkHubCache.Controls.Add(ExpireTimeout)

            ' Counts are polled rather than pushed, so the display can lag the service by up to
            ' two seconds.
            T.Interval = 2000
            AddHandler T.Tick, New EventHandler(AddressOf Tick)
            T.Enabled = True

        End Sub

        ''' <summary>
        ''' The counter labels stack downward under the heading with 2-unit gaps and take the full
        ''' panel width; the two clear buttons stack upward from the panel's bottom edge.
        ''' </summary>
        Public Sub Resize()

            MyForm.LabelHubCache.Location = New Point(Scale.X(4), Scale.Y(4))
            MyForm.LabelHubCache.Size = New Size(Scale.X(100), Scale.Y(16))
            MyHelp.Size = New Size(Scale.X(20), Scale.Y(20))
            MyHelp.Location = New Point(MyForm.PanelNetworkHubCache.Width - MyHelp.Width - Scale.X(2), Scale.Y(2))

            HubCount.Size = New Size(MyForm.PanelNetworkHubCache.Width, Scale.Y(15))
            HubCount.Location = New Point(Scale.X(2), MyForm.LabelHubCache.Bottom + Scale.Y(15))
            HubExpireCount.Size = New Size(MyForm.PanelNetworkHubCache.Width, Scale.Y(15))
            HubExpireCount.Location = New Point(HubCount.Left, HubCount.Bottom + Scale.Y(2))
            HubRemoveCount.Size = New Size(MyForm.PanelNetworkHubCache.Width, Scale.Y(15))
            HubRemoveCount.Location = New Point(HubExpireCount.Left, HubExpireCount.Bottom + Scale.Y(2))
            ConCacheCount.Size = New Size(MyForm.PanelNetworkHubCache.Width, Scale.Y(15))
            ConCacheCount.Location = New Point(HubRemoveCount.Left, HubRemoveCount.Bottom + Scale.Y(2))

            ExpireTimeout.Size = New Size(ConCacheCount.Width, Scale.Y(20))
            ExpireTimeout.Location = New Point(ConCacheCount.Left, ConCacheCount.Bottom + Scale.Y(2))
            ExpireTimeoutVal.Size = New Size(Scale.X(150), Scale.Y(15))
            ' Centres the value label under the slider using integer division. For a slider at
            ' Left 2 with Width 200 and a 150-wide label, X = (200 − 150) \ 2 + 2 = 27.
            ExpireTimeoutVal.Location = New Point((ExpireTimeout.Width - ExpireTimeoutVal.Width) \ 2 + ExpireTimeout.Left, ExpireTimeout.Bottom)

            ClearConCache.Size = New Size(Scale.X(150), Scale.Y(20))
            ClearConCache.Location = New Point(HubCount.Left, MyForm.PanelNetworkHubCache.Height - ClearConCache.Height - Scale.Y(4))

            ClearHubs.Size = New Size(Scale.X(150), Scale.Y(20))
            ClearHubs.Location = New Point(HubCount.Left, ClearConCache.Top - ClearHubs.Height - Scale.Y(4))

        End Sub

        ''' <summary>
        ''' Changes the display for the current status
        ''' </summary>
        Private Sub Tick(ByVal s As Object, ByVal e As EventArgs)

            ' The clear buttons also call this with Nothing for both arguments, which it never
            ' reads.
            HubCount.Text = "Hub Cache Count: " & NetworkCore.HubCacheService.GetHubCount.ToString
            HubExpireCount.Text = "Hubs Expired: " & NetworkCore.HubCacheService.GetHubExpireCount.ToString
            HubRemoveCount.Text = "Hubs Removed: " & NetworkCore.HubCacheService.GetHubRemoveCount.ToString
            ConCacheCount.Text = "Connection Cache Count: " & NetworkCore.HubCacheService.GetConnectionCacheHubCount().ToString()

        End Sub

        ''' <summary>
        ''' Clears out our cached connections and attempts to fetch a new set 
        ''' of results
        ''' </summary>
        Private Sub ClearConCache_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ClearConCache.Click

            If MsgBox("Are you sure you want to clear the connection cache?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "DalbeBex Pro") = MsgBoxResult.Yes Then
                NetworkCore.HubCacheService.ClearConnectionCache()
                ' Refreshes at once rather than waiting up to two seconds for the next tick.
                Tick(Nothing, Nothing)
            End If

        End Sub

        ''' <summary>
        ''' Clears the in-memory hub cache
        ''' </summary>
        Private Sub ClearHubs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ClearHubs.Click

            If MsgBox("Are you sure you want to clear the hub cache?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "DalbeBex Pro") = MsgBoxResult.Yes Then
                NetworkCore.HubCacheService.ClearHubCache()
                Tick(Nothing, Nothing)
            End If

        End Sub

        ''' <summary>
        ''' Shows explanatory information for this screen
        ''' </summary>
        Private Sub MyHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyHelp.Click
            MsgBox("The hub cache remembers all hubs encountered on the network. It also stores information such as whether they've been searched before. The connection cache keeps a fresh list of hubs to connect to." _
                   , MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "DalbeBex Pro")
        End Sub

        Private Sub ExpireTimeout_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ExpireTimeout.ValueChanged

            ' The label reads the value back from the service rather than from the slider, so it
            ' shows what the service holds after the assignment.
            NetworkCore.HubCacheService.ExpireTimeoutMinutes = ExpireTimeout.Value
            ExpireTimeoutVal.Text = "Expire hubs in " & NetworkCore.HubCacheService.ExpireTimeoutMinutes.ToString & " min."

        End Sub

    End Class

End Namespace
