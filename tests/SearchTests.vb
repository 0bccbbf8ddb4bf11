Imports DalbeBex.Tests.Use
Imports System.Reflection
Imports DalbeBex

''' <summary>
''' The search jobs and a download from copy B (CopyB), with the test's program as copy A.
''' </summary>
<Collection("Program")>
Public Class SearchTests
    Implements IClassFixture(Of CopyB)

    ''' <summary>
    ''' The copy B fixture, built once by xUnit for all tests in this class and handed to each
    ''' test's constructor. Index 1 of its Names and Path is the file that both download tests
    ''' expect in A's Downloads folder.
    ''' </summary>
    Private ReadOnly B As CopyB

    Public Sub New(ByVal TheB As CopyB)
        B = TheB
    End Sub

    <Fact>
    Public Sub SearchListsBsHitsGroupedAndSortedAndStops()
        Dim Form As FormMain = StartA()
        Try
            ' The setting is written before the first search, so every search made in this test
            ' starts with this value in place.
            SettingsService.ReadWrite("Search.MaxTime", "6000")
            ' Blank text makes Search return Nothing after clicking Search, because no panel is
            ' awaited for it. The program's answer is the dialog handled on the next line.
            Search(Form, " ", 0, 0)
            ' Answer comes from the imported Use module. It answers the open dialog with OK and
            ' returns the dialog's text.
            Assert.Equal("Please enter something to search for.", Answer(Form, "OK"))
            ' The blank search added no entry to the form's private search list.
            Assert.Empty(Searches(Form))

            ' By name, then by size: each search a panel under Search in the Go menu.
            Dim ByName As ClassSearchHelper.ClassGUISearch = Search(Form, "walrus", 0, SearchResults.ClassSearchResultsUIDispatcher.EnumSortCriteria.FileName)
            ' Each hit is a row of cell texts: H(0) is the file name, H(1) the source count and
            ' H(2) the size. WaitForHits returns only after at least 3 rows exist and a short
            ' pause has passed.
            Dim Hits As List(Of String()) = WaitForHits(Form, ByName, 3)
            ' Name order compares the texts after "walrus ", so "film" sorts before "notes", and
            ' "notes" before "song".
            Assert.Equal({"walrus film.avi", "walrus notes.txt", "walrus song.mp3"}, Hits.Select(Function(H) H(0)))
            ' Every hit counts one source, because B is the only copy sharing these files.
            Assert.All(Hits, Sub(H) Assert.Equal("Sources: 1", H(1)))
            Assert.StartsWith("Establishing reliable link.", ByName.LabelStatus.Text)
            ' The enum value is passed as an Integer and goes straight into
            ' ComboBoxSearchSort.SelectedIndex. The enum's order must therefore match the order of
            ' the combo box items.
            Dim BySize As ClassSearchHelper.ClassGUISearch = Search(Form, "walrus", 0, SearchResults.ClassSearchResultsUIDispatcher.EnumSortCriteria.Size)
            Hits = WaitForHits(Form, BySize, 3)
            ' Size order is ascending: film 90000, song 150000, notes 210000. This differs from
            ' the name order, so the two searches really sort differently.
            Assert.Equal({"walrus film.avi", "walrus song.mp3", "walrus notes.txt"}, Hits.Select(Function(H) H(0)))
            ' The expected sizes are built with Util.FriendlyFileSize, the same helper the row
            ' text is formatted with. The check therefore does not depend on how sizes are
            ' rounded.
            Assert.Equal({"Size: " & Util.FriendlyFileSize(90000), "Size: " & Util.FriendlyFileSize(150000), "Size: " & Util.FriendlyFileSize(210000)}, Hits.Select(Function(H) H(2)))
            ' MenuItems lists the Go menu as "Top/Item". Each search adds an item under Search
            ' named by its text, so both walrus searches show up after "New Search".
            Assert.Equal({"Search/New Search", "Search/walrus", "Search/walrus"}, MenuItems(Form).Where(Function(M) M.StartsWith("Search/")))
            ' Each item opens its own search.
            For Each Item As Integer In {1, 2}
                ' MenuItems(0) is the Go menu and its MenuItems(1) is Search. Items 1 and 2 are
                ' the searches in the order they were made. The click runs on the UI thread
                ' through Program.OnUI.
                Program.OnUI(Form, Sub() Form.MainMenu1.MenuItems(0).MenuItems(1).MenuItems(Item).PerformClick())
                ' Item 1 must show the name-sorted panel and item 2 the size-sorted one, so the
                ' menu order follows the order in which the searches were created.
                Assert.True(If(Item = 1, ByName, BySize).ThePanel.Visible)
            Next
            ' HomeText joins the text pieces of Home's SearchLabel as they are drawn. Both walrus
            ' searches are still open at this point.
            Assert.Contains("There are 2 searches open.", TransferTests.HomeText(Form, "SearchLabel"))

            ' Audio only; then Close ends the first two searches and removes their panels.
            Dim Audio As ClassSearchHelper.ClassGUISearch = Search(Form, "walrus", Library.Schema.Schema.SchemaTypes.Audio, 3)
            ' The type index is the schema's Audio value passed as SelectedIndex. Only the .mp3 of
            ' B's three walrus files is audio, so exactly one row is awaited.
            Assert.Equal({"walrus song.mp3"}, WaitForHits(Form, Audio, 1).Select(Function(H) H(0)))
            Use.Click(Form, ByName.ButtonClose)
            Use.Click(Form, BySize.ButtonClose)
            ' Searches reads FormMain's private SearchHelper list. Only the audio search is left
            ' in it once both closes have been clicked.
            Assert.Equal({Audio}, Searches(Form))
            ' The plain And evaluates both sides, so both panels are checked for disposal.
            Assert.True(ByName.ThePanel.IsDisposed And BySize.ThePanel.IsDisposed)
            ' Closing a search also removes its Go menu item. One "Search/walrus" item is left,
            ' for the audio search.
            Assert.Equal({"Search/New Search", "Search/walrus"}, MenuItems(Form).Where(Function(M) M.StartsWith("Search/")))
            ' Unlike the check before the closes, the Home count is polled. It catches up with the
            ' closed searches later rather than at once.
            Use.WaitFor(Function() TransferTests.HomeText(Form, "SearchLabel").Contains("There is 1 search open."), 10, "Home did not count 1 open search")

            ' Nothing has this word: no hits, and the search stops; Search More resumes it.
            Dim None As ClassSearchHelper.ClassGUISearch = Search(Form, "zebra", 0, 3)
            ' Open searches whose hubs are all searched leave the network thread idle.
            Dim Used As TimeSpan = Process.GetCurrentProcess.TotalProcessorTime
            ' The program runs inside this test's process, so the process's processor time covers
            ' A's network thread. A thread that kept spinning over the open searches would use up
            ' most of these 2 seconds.
            Threading.Thread.Sleep(2000)
            ' At most 1 CPU second may be spent while the test sleeps for 2.
            Assert.InRange((Process.GetCurrentProcess.TotalProcessorTime - Used).TotalSeconds, 0, 1)
            ' No hub holds a "zebra" hit, so the search is expected to end on its own and report
            ' "Search Stopped."
            Use.WaitFor(Function() None.LabelStatus.Text.StartsWith("Search Stopped."), 20, "the search did not stop")
            ' Rows reads until the list runs out. An empty list proves that no row was ever added.
            Assert.Empty(Rows(Form, None))
            ' TapLink taps the middle of the "Search More" link drawn inside the status label.
            TapLink(Form, None.LabelStatus, "Search More")
            ' The status switching back to "Searching " shows that the same search panel was
            ' resumed.
            Use.WaitFor(Function() None.LabelStatus.Text.StartsWith("Searching "), 10, "Search More did not resume")
        Finally
            ' Quitting in Finally means a failed assert still ends the program. The next test in
            ' the "Program" collection can then start its own copy.
            Program.Quit(Form)
        End Try
    End Sub

    <Fact>
    Public Sub DownloadsAHitFromBVerifiedByItsTree()
        Dim Form As FormMain = StartA()
        Try
            ' Sorting by name puts the film in row 0, which is the row tapped below.
            Dim Found As ClassSearchHelper.ClassGUISearch = Search(Form, "walrus", 0, SearchResults.ClassSearchResultsUIDispatcher.EnumSortCriteria.FileName)
            WaitForHits(Form, Found, 3)
            ' The film: the question comes once, and No keeps the search open.
            User.TapRow(Form, Found.SearchList, 0)
            Use.Click(Form, Found.ButtonDownload, False)
            Assert.Equal("Would you like to close the search?", Use.Answer(Form, "No"))
            ' The first Download click creates exactly one session. It is polled because the click
            ' only hands the job on.
            Use.WaitFor(Function() TransferService.GetDLSesCount = 1, 10, "no download")
            ' This session is kept to watch its THEX state and its completion later.
            Dim Film As Transfers.Downloads.DownloadSession = TransferService.GetDLSesAt(0)
            ' The second Download click on the same row asks nothing more and adds no session. The
            ' count stays 1 and the search stays listed.
            Use.Click(Form, Found.ButtonDownload)
            Assert.Equal({Found}, Searches(Form))
            Assert.Equal(1, TransferService.GetDLSesCount)

            TransferTests.GoTo_(Form, "Transfers", "Downloads")
            ' Field reads FormMain's DownloadHelper and then its AListViewDownloads list by
            ' reflection. Both are reached this way because the test has no other handle on them.
            Dim List As Controls.AdvListView.AdvListView3 = CType(TransferTests.Field(TransferTests.Field(Form, "DownloadHelper"), "AListViewDownloads"), Controls.AdvListView.AdvListView3)
            ' Cell 0 of the first download row is the file name taken from B's hit.
            Assert.Equal("walrus film.avi", TransferTests.ListRow(Form, List, 0)(0))
            ' Its Tiger tree comes from B's upload server through THEX; it arrives whole, with the
            ' SHA1 and Tiger tree root of B's hit.
            Use.WaitFor(Function() Film.AllDone OrElse CType(TransferTests.Field(Film, "_MyTHEX"), Transfers.THEX.THEX).GotTHEX, 30, "no THEX")
            ' The wait before this line also ends when the download is complete, so it cannot hang
            ' when the file finishes first. This assert then requires that the tree arrived while
            ' the download was still running.
            Assert.False(Film.AllDone)
            ' A saves finished files in its own Downloads folder under B's file name.
            Dim Arrived As String = IO.Path.Combine(Program.AppDir, "Downloads", B.Names(1))
            Use.WaitFor(Function() Film.AllDone And IO.File.Exists(Arrived), 60, "the film did not arrive")
            ' The bytes must equal B's original file, read from B's share path.
            Assert.Equal(IO.File.ReadAllBytes(B.Path(1)), IO.File.ReadAllBytes(Arrived))
            ' Hashes gives "SHA1.TigerRoot" in Base32. Joining the session's two URN digests the
            ' same way checks both hashes against the downloaded bytes in one comparison.
            Assert.Equal(Film.MyFile.SHA1.URNDigest & "." & Film.MyFile.TTR.URNDigest, Hashes(IO.File.ReadAllBytes(Arrived)))
        Finally
            Program.Quit(Form)
        End Try
    End Sub

    <Fact>
    Public Sub ADownloadWithoutSourcesFindsBByUrn()
        Dim Form As FormMain = StartA()
        Try
            ' The film by its hashes alone, as a download whose sources are gone.
            Dim Data() As Byte = IO.File.ReadAllBytes(B.Path(1))
            ' Hash(0) is the SHA1 and Hash(1) the Tiger tree root, both Base32 as Hashes joins
            ' them.
            Dim Hash() As String = Hashes(Data).Split("."c)
            ' The payload names the file only by name, size and the two URNs. Since it has no
            ' source, the transfer service must find one.
            Dim Film As New MessageServiceNamespace.Payloads.Download
            Film.FileName = B.Names(1)
            Film.Size = Data.Length
            Film.URNSHA1 = New URN("urn:sha1:" & Hash(0))
            Film.URNTTR = New URN("urn:tree:tiger/:" & Hash(1))
            ' Posting the payload with DownloadStart is how the download is started here, so no
            ' source is added through the user interface.
            MessageService.AddTransferService(TransferService, ClassThreadMessageHandler.tMsgTransferService.DownloadStart, Film)
            ' SearchMan searches by URN under a GUID of its own, which the hub passes on to B.
            Dim Man As Object = TransferTests.Field(TransferService, "MySearchMan")
            Dim Id As Guid
            ' SearchGUID stays Guid.Empty until the search man has begun a source search. The loop
            ' reads it into Id so the next waits can match on it.
            Use.WaitFor(Function()
                            Id = CType(TransferTests.Field(Man, "SearchGUID"), Guid)
                            Return Id <> Guid.Empty
                        End Function, 20, "no source search")
            Use.WaitFor(Function() B.HubStandIn.Log.Contains("Q2 " & Id.ToString & " forwarded to 1 leaves"), 10, "the hub got no search")
            ' Single requires exactly one search in SearchService with that GUID, so the search
            ' man made a single search.
            Dim ByUrn As ClassSearch = SearchService.Searches.Cast(Of ClassSearch).Single(Function(S) S.MySearchGUID = Id)
            ' The URN search carries three URNs in this order: the SHA1, the bitprint and the
            ' Tiger tree. The bitprint is "urn:bitprint:" followed by the SHA1, a dot and the tree
            ' root, which is the same string Hashes returns.
            Assert.Equal({Film.URNSHA1.ToString, "urn:bitprint:" & Hash(0) & "." & Hash(1), Film.URNTTR.ToString}, ByUrn.MyURNs.Select(Function(U) U.ToString))
            Dim Arrived As String = IO.Path.Combine(Program.AppDir, "Downloads", B.Names(1))
            Use.WaitFor(Function() IO.File.Exists(Arrived), 60, "the film did not arrive")
            Assert.Equal(Data, IO.File.ReadAllBytes(Arrived))
            ' The source search is removed once the download has found B and finished, which
            ' leaves SearchService empty.
            Use.WaitFor(Function() SearchService.Searches.Count = 0, 20, "the source search did not end")
        Finally
            Program.Quit(Form)
        End Try
    End Sub

    ''' <summary>
    ''' A file's SHA1 and Tiger tree root, by the program's own hashes.
    ''' </summary>
    Private Shared Function Hashes(ByVal Data() As Byte) As String
        ' These are the program's own hash classes, so the digests come out the way the program
        ' computes them for URNs.
        Dim SHA1 As New Hash.SHA1, Tree As New Hash.Tiger.Native
        ' SHA1 takes the buffer and a count, and the whole array is hashed. The Tiger tree takes
        ' the array alone.
        SHA1.UpdateHash(Data, Data.Length)
        Tree.UpdateHash(Data)
        ' Both digests are Base32 and joined by a dot. Callers split on "." to get them back.
        Return ConvertBase.ToBase32String(SHA1.GetHash) & "." & ConvertBase.ToBase32String(Tree.GetHash)
    End Function

    ''' <summary>
    ''' Copy A with the hub in its hub cache and no downloads; returns once A has joined the hub.
    ''' </summary>
    Friend Shared Function StartA() As FormMain
        ' The hub cache file is written before the program starts, so it is already there when A
        ' loads. BinaryWriter writes the Integer 1 as four bytes and each string with a length
        ' prefix.
        Using W As New IO.BinaryWriter(IO.File.Create(IO.Path.Combine(Program.AppDir, "ConHubs.pg2")))
            W.Write(1) : W.Write(Now.ToString) : W.Write(CopyB.Hub.ToString) : W.Write(Now.ToString)
        End Using
        ' Empty Temp and Downloads folders keep an earlier test's files from being taken up as
        ' downloads.
        TransferTests.ClearFolders()
        ' TransferTests.Start returns only after FormMain's Load has finished, so the connect
        ' below cannot be undone by Load.
        Dim Form As FormMain = TransferTests.Start()
        Use.SetConnected(Form, True)
        ' Every search test needs A joined to CopyB.Hub, because the searches and PUSHes go
        ' through it.
        Use.WaitFor(Function() Use.ConnectedTo(CopyB.Hub) IsNot Nothing, 30, "A did not join the hub")
        Return Form
    End Function

    Friend Shared Function Searches(ByVal Form As FormMain) As ClassSearchHelper.ClassGUISearch()
        ' SearchHelper is a private instance field of FormMain, read by reflection.
        Dim Helper As ClassSearchHelper = CType(GetType(FormMain).GetField("SearchHelper", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), ClassSearchHelper)
        ' The array is a snapshot. Callers compare its length before and after an action.
        Return Helper.Searches.Cast(Of ClassSearchHelper.ClassGUISearch).ToArray()
    End Function

    ''' <summary>
    ''' Search > New Search: the text, type and sort, then Search; returns the new search's panel.
    ''' </summary>
    Friend Shared Function Search(ByVal Form As FormMain, ByVal Text As String, ByVal Type As Integer, ByVal Sort As Integer) As ClassSearchHelper.ClassGUISearch
        ' Use.Show opens Search > New Search, so the text box and the combo boxes are the ones
        ' visible.
        Use.Show(Form, "Search", "New Search")
        ' The count taken before the click lets the new panel be told apart from searches already
        ' open.
        Dim Before As Integer = Searches(Form).Length
        ' The controls are set on the UI thread, because the test runs on another thread.
        Program.OnUI(Form, Sub()
                               Form.TextBoxSearch.Text = Text
                               Form.ComboBoxSearchType.SelectedIndex = Type
                               Form.ComboBoxSearchSort.SelectedIndex = Sort
                           End Sub)
        Use.Click(Form, Form.ButtonSearch, False)
        ' After trimming, blank text makes no search, so no panel is awaited and Nothing is
        ' returned.
        If Text.Trim = "" Then Return Nothing
        Use.WaitFor(Function() Searches(Form).Length > Before, 10, "no search panel")
        ' New searches are added at the end of the helper's list, so Last is the one just made.
        Dim Made As ClassSearchHelper.ClassGUISearch = Searches(Form).Last
        ' Returning only once the panel is visible makes the caller's menu and status checks read
        ' the new search.
        Use.WaitFor(Function() Made.ThePanel.Visible, 10, "the search panel is not shown")
        Return Made
    End Function

    Friend Shared Function WaitForHits(ByVal Form As FormMain, ByVal Search As ClassSearchHelper.ClassGUISearch, ByVal Count As Integer) As List(Of String())
        ' The wait uses >=, so more than Count rows may come back.
        Use.WaitFor(Function() Rows(Form, Search).Count >= Count, 30, "no hits")
        ' The half-second pause lets rows arriving just after the count is reached be listed
        ' before the final read.
        Threading.Thread.Sleep(500)
        Return Rows(Form, Search)
    End Function

    ''' <summary>
    ''' The hits a search lists: each row's cell texts, as the list draws them.
    ''' </summary>
    Private Shared Function Rows(ByVal Form As FormMain, ByVal Search As ClassSearchHelper.ClassGUISearch) As List(Of String())
        ' Rows are read one index at a time. ListRow returns an empty array past the last entry,
        ' which ends the loop.
        Dim Result As New List(Of String())
        Do
            Dim Row() As String = TransferTests.ListRow(Form, Search.SearchList, Result.Count)
            If Row.Length = 0 Then Return Result
            Result.Add(Row)
        Loop
    End Function

    Private Shared Function MenuItems(ByVal Form As FormMain) As List(Of String)
        Dim Names As New List(Of String)
        Program.OnUI(Form, Sub()
                               ' Only the Go menu is walked, two levels deep. A top item without
                               ' children adds no name.
                               For Each Top As MenuItem In Form.MainMenu1.MenuItems(0).MenuItems
                                   For Each Item As MenuItem In Top.MenuItems
                                       Names.Add(Top.Text & "/" & Item.Text)
                                   Next
                               Next
                           End Sub)
        Return Names
    End Function

    ''' <summary>
    ''' A tap on the link with this text in a label.
    ''' </summary>
    Private Shared Sub TapLink(ByVal Form As FormMain, ByVal Label As Controls.Label, ByVal Text As String)
        ' MyClickableText is a private field of the program's Label control, so it is reached by
        ' reflection.
        Dim Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim Spot As Drawing.Rectangle = Nothing
        Use.WaitFor(Function()
                        Program.OnUI(Form, Sub()
                                               ' DoEvents first lets the label lay out pending
                                               ' text. Until then the link may have no position.
                                               Application.DoEvents()
                                               For Each Link As Object In CType(GetType(Controls.Label).GetField("MyClickableText", Flags).GetValue(Label), ArrayList)
                                                   ' Each link entry is matched by its Text field. Its
                                                   ' Position rectangle is where the link is drawn in
                                                   ' the label.
                                                   If CStr(Link.GetType.GetField("Text").GetValue(Link)) = Text Then Spot = CType(Link.GetType.GetField("Position").GetValue(Link), Drawing.Rectangle)
                                               Next
                                           End Sub)
                        ' Spot stays empty until a matching link with a real position is found, so
                        ' the wait retries.
                        Return Not Spot.IsEmpty
                    End Function, 10, "no link " & Text)
        ' The tap lands in the rectangle's middle. For example, X 10 and Width 40 give 30, using
        ' integer division.
        Use.Tap(Form, Label, Spot.X + Spot.Width \ 2, Spot.Y + Spot.Height \ 2)
    End Sub

End Class

''' <summary>
''' Copy B behind a firewall: another socket holds its TCP port, so nothing can connect to it.
''' </summary>
Public Class FirewalledB
    Inherits CopyB

    Public Sub New()
        ' True is the only thing this class adds to CopyB's construction.
        MyBase.New(True)
    End Sub

End Class

''' <summary>
''' Sharing the "Program" collection makes xUnit run this class one at a time with the other program
''' tests, because they all drive the same in-process program and its shared services.
''' </summary>
<Collection("Program")>
Public Class PushTests
    Implements IClassFixture(Of FirewalledB)

    ''' <summary>
    ''' This is a firewalled B fixture, made once for the class. Nothing can connect to it, so the
    ''' file can only come through a PUSH.
    ''' </summary>
    Private ReadOnly B As FirewalledB

    Public Sub New(ByVal TheB As FirewalledB)
        B = TheB
    End Sub

    <Fact>
    Public Sub APushThroughTheHubMakesBConnectBack()
        ' StartA clears A's folders and joins the hub, the same as for the search tests.
        Dim Form As FormMain = SearchTests.StartA()
        Try
            ' A is told it is not firewalled (Network > Home), as a PUSH asks B to connect to it.
            Use.Show(Form, "Network", "Home")
            ' With Nothing as the filter, the first Label in Network Home is taken. Its tap
            ' changes A's firewalled status.
            Dim Firewalled As Controls.Label = Use.Find(Of Controls.Label)(Form.PanelNetworkHome, Nothing)
            ' BeginInvoke does not wait. The tap opens a question that has to be answered on the
            ' next line, and an Invoke would block until that question closed.
            Form.BeginInvoke(New MethodInvoker(Sub() Use.Tap(Form, Firewalled, 4, Firewalled.Height \ 2)))
            ' Answering Yes confirms that A is not firewalled, so B is asked to connect to A.
            Assert.Contains("firewalled status to False", Use.Answer(Form, "Yes"))
            Dim Found As ClassSearchHelper.ClassGUISearch = SearchTests.Search(Form, "film", 0, 3)
            SearchTests.WaitForHits(Form, Found, 1)
            ' The search must still be running before Yes closes it below.
            Use.WaitFor(Function() Found.LabelStatus.Text.StartsWith("Searching "), 10, "not searching")
            ' Download, and Yes closes the search.
            User.TapRow(Form, Found.SearchList, 0)
            ' This click raises the close question that the next line answers.
            Use.Click(Form, Found.ButtonDownload, False)
            Assert.Equal("Would you like to close the search?", Use.Answer(Form, "Yes"))
            ' Yes closes the search and switches to the Downloads panel.
            Use.WaitFor(Function() SearchTests.Searches(Form).Length = 0 And Form.PanelDownloads.Visible, 10, "the search is open")
            Dim Arrived As String = IO.Path.Combine(Program.AppDir, "Downloads", B.Names(1))
            Use.WaitFor(Function() IO.File.Exists(Arrived), 60, "the film did not arrive")
            ' The file arrived even though nothing can connect to B, so B must have connected
            ' back.
            Assert.Equal(IO.File.ReadAllBytes(B.Path(1)), IO.File.ReadAllBytes(Arrived))
            Assert.Matches("PUSH \(UDP from 10.77.0.1:\d+\) for [-0-9a-f]+ sent to 10.77.0.2:", B.HubStandIn.Log)
        Finally
            Program.Quit(Form)
        End Try
    End Sub

End Class
