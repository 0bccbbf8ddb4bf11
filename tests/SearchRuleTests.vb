Imports DalbeBex.Tests.PacketTests
Imports System.Net
Imports DalbeBex
Imports DalbeBex.SearchResults

''' <summary>
''' The rules the search jobs rest on, on the running program: how a QH2 is read into hits, how
''' hits are grouped by SHA1 and sorted, and when a search stops.
''' </summary>
<Collection("Program")>
Public Class SearchRuleTests
    Implements IClassFixture(Of LibraryJobs.RunningProgram)

    ''' <summary>
    ''' The running program's main form, shared through the fixture; UI objects are made on its
    ''' thread.
    ''' </summary>
    Private ReadOnly Form As FormMain
    ''' <summary>
    ''' Every hit a NewSearch raises, in arrival order; xUnit makes a new instance per test, so each
    ''' test starts with it empty.
    ''' </summary>
    Private ReadOnly Got As New List(Of StructSearchResult)

    Public Sub New(ByVal Running As LibraryJobs.RunningProgram)
        Form = Running.Form
    End Sub

    Private Shared Function Bytes(ByVal Count As Integer, ByVal Value As Byte) As Byte()
        Return Enumerable.Repeat(Value, Count).ToArray()
    End Function

    ''' <summary>
    ''' A search for "walrus" whose hits go to Got.
    ''' </summary>
    Private Function NewSearch() As ClassSearch
        ' The dispatcher's NewSearchResult event is how hits leave the search here, which lets
        ' tests read GotQH2's output from Got.
        Dim Results As New Transfers.Search.SearchResultsDLDispatcher
        AddHandler Results.NewSearchResult, Sub(R) Got.Add(R)
        Return New ClassSearch(Guid.NewGuid, "walrus", Nothing, Nothing, Nothing, Results)
    End Function

    Private Shared Function QH2(ByVal Search As ClassSearch, Optional ByVal From As String = "10.0.0.9") As ClassPacket
        Dim P As New ClassPacket("QH2")
        P.AddPayloadByte(0)
        P.AddPayloadGUID(Search.MySearchGUID)
        Child(P, "NA").AddPayloadIPEndPoint(New IPEndPoint(IPAddress.Parse(From), 6399))
        Return P
    End Function

    Private Shared Function Hit(ByVal QH2 As ClassPacket, ByVal Family As String, ByVal Digest() As Byte, Optional ByVal Url As Boolean = True) As ClassPacket
        ' The URN child holds the family name then the digest; a hit without a URL child is
        ' dropped, as "no url.txt" shows below.
        Dim H As ClassPacket = Child(QH2, "H")
        Dim U As ClassPacket = Child(H, "URN")
        U.AddPayloadString(Family, True)
        U.AddPayloadBytes(Digest)
        If Url Then Child(H, "URL")
        Return H
    End Function

    Private Shared Sub DN(ByVal H As ClassPacket, ByVal Name As String, Optional ByVal Size As Integer = -1)
        Dim D As ClassPacket = Child(H, "DN")
        ' Without an SZ child the size must come first in the DN, before the name.
        If Size >= 0 Then D.AddPayloadInt(Size)
        D.AddPayloadString(Name, False)
    End Sub

    ''' <summary>
    ''' The QH2 as it comes by UDP: framed, parsed back and handed to the search.
    ''' </summary>
    Private Shared Sub Deliver(ByVal Search As ClassSearch, ByVal QH2 As ClassPacket)
        ' The round trip through bytes gives GotQH2 a tree the parser built, as one from the
        ' network would be, rather than the objects built here.
        QH2.SetUpHeader()
        Dim Data() As Byte = New ClassPacketMaker().EncodePacket(QH2)
        Dim Parser As New ClassPacketParser
        Dim At As Integer = 0
        Dim Header As ClassPacketHeader = Parser.ParsePacketHeader(Data, At, Data.Length, "")
        Dim Packet As New ClassPacketProcessor.ClassGotPacket
        Packet.Packet = Parser.ParsePacket(Data, At, Data.Length, Header, Nothing, "")
        Packet.PacketMedia = ClassPacketProcessor.ClassGotPacket.EnumPacketMedia.UDP
        Packet.IPEndPoint = New IPEndPoint(IPAddress.Parse("10.0.0.9"), 6399)
        Search.GotQH2(Packet, 0, Search.MySearchGUID, Packet.IPEndPoint)
    End Sub

    <Fact>
    Public Sub AQueryHitIsReadByItsUrnFamilyNameAndSize()
        Dim Search As ClassSearch = NewSearch()
        Dim P As ClassPacket = QH2(Search)
        Child(P, "NH").AddPayloadIPEndPoint(New IPEndPoint(IPAddress.Parse("10.0.0.1"), 6346))
        Child(P, "FW")
        Dim Group As ClassPacket = Child(P, "HG")
        Group.AddPayloadByte(1)
        Dim SS As ClassPacket = Child(Group, "SS")
        SS.AddPayloadInt(CShort(2)) : SS.AddPayloadByte(3) : SS.AddPayloadInt(700)
        ' The HG group 1 carries an SS whose last field is 700, and the G child with 1 ties a.txt
        ' to that group, which is why its UploadSpeed is 700.
        Dim H As ClassPacket = Hit(P, "sha1", Bytes(20, 1))
        DN(H, "a.txt", 1000)
        Child(H, "G").AddPayloadByte(1)
        ' With SZ (8 or 4 bytes) the DN is the name alone.
        H = Hit(P, "bp", Bytes(20, 2).Concat(Bytes(24, 3)).ToArray())
        ' 3000000000 is above Integer's 2147483647, so it goes as a Long in the 8-byte form;
        ' c.avi's SZ of 5000 is an Integer and comes after its DN.
        Child(H, "SZ").AddPayloadInt(3000000000L)
        DN(H, "b.iso")
        ' "tree:tiger/" and "ttr" both end up as the ttr URN, while md5 gives neither URN.
        H = Hit(P, "tree:tiger/", Bytes(24, 4))
        DN(H, "c.avi")
        Child(H, "SZ").AddPayloadInt(5000)
        DN(Hit(P, "ttr", Bytes(24, 5)), "d.txt", 7)
        DN(Hit(P, "md5", Bytes(16, 6)), "e.txt", 8)
        ' Lacking a URL child, this hit is left out of Got, so six results come from seven hits.
        DN(Hit(P, "sha1", Bytes(20, 7), False), "no url.txt", 9)
        ' A name that echoes the query's fake text back.
        DN(Hit(P, "sha1", Bytes(20, 8)), "walrus -\ f.txt", 10)
        ' The fake name loses the query echo and gains "[FAKE] ", and the hit keeps 6399, the NA
        ' port, as FakePort.
        Deliver(Search, P)

        Assert.Equal({"a.txt", "b.iso", "c.avi", "d.txt", "e.txt", "[FAKE] walrus f.txt"}, Got.Select(Function(R) R.DescriptiveName))
        Assert.Equal({1000UL, 3000000000UL, 5000UL, 7UL, 8UL, 10UL}, Got.Select(Function(R) R.Size))
        Dim Sha1 As Func(Of Byte, String) = Function(B) New URN(Bytes(20, B), URN.UrnFamilies.sha1).ToString
        Dim Tree As Func(Of Byte, String) = Function(B) New URN(Bytes(24, B), URN.UrnFamilies.ttr).ToString
        Assert.Equal({Sha1(1), Sha1(2), Nothing, Nothing, Nothing, Sha1(8)}, Got.Select(Function(R) If(R.URNsha1 Is Nothing, Nothing, R.URNsha1.ToString)))
        Assert.Equal({Nothing, Tree(3), Tree(4), Tree(5), Nothing, Nothing}, Got.Select(Function(R) If(R.URNttr Is Nothing, Nothing, R.URNttr.ToString)))
        Assert.Equal({False, False, False, False, False, True}, Got.Select(Function(R) R.IsFake))
        Assert.Equal(6399, Got(5).FakePort)
        Assert.Equal(700UI, Got(0).UploadSpeed)
        ' FW, the one NH and the NA apply to every hit of the packet, not to a single H.
        Assert.True(Got.All(Function(R) R.IsFirewalled And R.NeighboringHub.Count = 1 And R.NodeAddress.ToString = "10.0.0.9:6399"))
    End Sub

    ''' <summary>
    ''' A hit of a file from a node, as GotQH2 gives it.
    ''' </summary>
    Private Shared Function R(ByVal Name As String, ByVal Sha1 As Byte, ByVal From As String, Optional ByVal Size As ULong = 100, Optional ByVal Speed As UInteger = 0, Optional ByVal Busy As Boolean = False, Optional ByVal Fake As Boolean = False) As StructSearchResult
        Dim Result As New StructSearchResult
        Result.DescriptiveName = Name
        ' A Sha1 of 0 leaves the hit without a SHA1 URN.
        If Sha1 <> 0 Then Result.URNsha1 = New URN(Bytes(20, Sha1), URN.UrnFamilies.sha1)
        Result.NodeAddress = Use.EP(From)
        Result.Size = Size
        Result.UploadSpeed = Speed
        Result.MaxTransfers = 1
        ' A QueueLength of 2 against MaxTransfers of 1 marks the source busy.
        If Busy Then Result.QueueLength = 2
        Result.IsFake = Fake
        Return Result
    End Function

    <Fact>
    Public Sub HitsAreGroupedBySha1AndSortedFiveWays()
        Dim Sort As Func(Of ClassSearchResultsUIDispatcher.EnumSortCriteria, ClassSearchResultsUIDispatcher) =
            Function(Criteria)
                Dim Results As ClassSearchResultsUIDispatcher = Nothing
                ' The dispatcher is made on the form's thread because it takes a list view and the
                ' form; Add is then called from the test thread.
                Program.OnUI(Form, Sub() Results = New ClassSearchResultsUIDispatcher(New Controls.AdvListView.AdvListView3, Form))
                Results.SortCriteria = Criteria
                For Each Result As StructSearchResult In {R("gamma", 3, "10.0.0.1:1", 900, 500, True), R("beta", 1, "10.0.0.1:1", 500, 100),
                        R("delta", 4, "10.0.0.1:1", 50, 50, Fake:=True), R("alpha", 2, "10.0.0.1:1", 300, 900), R("beta", 1, "10.0.0.2:1"),
                        R("gamma", 3, "10.0.0.2:1", Busy:=True), R("beta", 1, "10.0.0.3:1"), R("beta", 1, "10.0.0.3:2")}
                    Results.Add(Result)
                Next
                Return Results
            End Function
        Dim Order As Func(Of ClassSearchResultsUIDispatcher, String()) = Function(Results) Enumerable.Range(0, Results.GetResultGroupCount).Select(Function(i) Results.GetResultGroupAt(i).FileName).ToArray()

        ' One group per SHA1, a source per address (a second hit from an address is not another);
        ' groups with as many sources stay in the order they came.
        Dim BySources As ClassSearchResultsUIDispatcher = Sort(ClassSearchResultsUIDispatcher.EnumSortCriteria.Sources)
        Assert.Equal({"beta", "gamma", "delta", "alpha"}, Order(BySources))
        Assert.Equal({3, 2, 1, 1}, Enumerable.Range(0, 4).Select(Function(i) BySources.GetResultGroupAt(i).Sources))
        BySources.Add(R("nameless", 0, "10.0.0.1:1"))
        BySources.Add(R("nameless", 0, "10.0.0.1:1"))
        ' Hits without a SHA1 are not merged: the two nameless hits from one address make two
        ' groups, 4 + 2 = 6.
        Assert.Equal(6, BySources.GetResultGroupCount)
        Assert.Equal({"alpha", "beta", "delta", "gamma"}, Order(Sort(ClassSearchResultsUIDispatcher.EnumSortCriteria.FileName)))
        Dim BySpeed As ClassSearchResultsUIDispatcher = Sort(ClassSearchResultsUIDispatcher.EnumSortCriteria.Speed)
        ' Group speeds 900, 500, 100 and 50 give alpha, gamma, beta, delta; the 0-speed hits of
        ' beta and gamma do not lower them.
        Assert.Equal({"alpha", "gamma", "beta", "delta"}, Order(BySpeed))
        ' A faster source moves its group up.
        BySpeed.Add(R("delta", 4, "10.0.0.2:1", Speed:=2000))
        ' delta now has a 2000 source, beyond alpha's 900, and the others keep their order.
        Assert.Equal({"delta", "alpha", "gamma", "beta"}, Order(BySpeed))
        ' Not fake first, then neither firewalled nor busy, then more sources.
        Assert.Equal({"beta", "alpha", "gamma", "delta"}, Order(Sort(ClassSearchResultsUIDispatcher.EnumSortCriteria.Availability)))
        ' Availability, just above: delta is fake, so last; both of gamma's sources are busy; beta
        ' leads alpha on 3 sources to 1. By Size, ascending 50, 300, 500, 900, beta's and gamma's
        ' later hits of 100 do not pull them down.
        Assert.Equal({"delta", "alpha", "beta", "gamma"}, Order(Sort(ClassSearchResultsUIDispatcher.EnumSortCriteria.Size)))
    End Sub

    <Fact>
    Public Sub TheSelectedHitStaysSelectedAsRowsMoveAndScroll()
        ' Opens a search tab through the UI, sorted by Sources, and finds its ClassSearch by GUID
        ' so hits can be delivered to it directly.
        Dim Shown As ClassSearchHelper.ClassGUISearch = SearchTests.Search(Form, "walrus", 0, ClassSearchResultsUIDispatcher.EnumSortCriteria.Sources)
        Try
            Dim Search As ClassSearch = SearchService.Searches.Cast(Of ClassSearch).First(Function(S) S.MySearchGUID = Shown.GUID)
            Dim P As ClassPacket = QH2(Search)
            For I As Byte = 1 To 12
                DN(Hit(P, "sha1", Bytes(20, I)), "walrus " & I & ".txt", 1000)
            Next
            Deliver(Search, P)
            Dim Selected = Function() DirectCast(TransferTests.Field(Shown.SearchList, "MySelectedItems"), ArrayList).Cast(Of Integer).ToArray()
            ' Row 11 showing means all twelve rows are in; Refresh then lays them out before the
            ' tap.
            Assert.True(User.WaitFor(Function() TransferTests.ListRow(Form, Shown.SearchList, 11).Length > 0, 10))
            Program.OnUI(Form, Sub() Shown.SearchList.Refresh())
            User.TapRow(Form, Shown.SearchList, 1)
            Assert.Equal({1}, Selected())

            ' A second source moves row 3 to the top: the selected row moves down under it.
            P = QH2(Search, "10.0.0.8")
            DN(Hit(P, "sha1", Bytes(20, 4)), "walrus 4.txt", 1000)
            Deliver(Search, P)
            Assert.True(User.WaitFor(Function() TransferTests.ListRow(Form, Shown.SearchList, 0)(0) = "walrus 4.txt", 10))
            Assert.Equal({2}, Selected())

            ' Scrolled past it, the selected row is not at hand.
            Dim Items() As Object = Nothing
            Program.OnUI(Form, Sub()
                                   ' Scroll index 5 puts row 2 above the first visible row, so
                                   ' SelectedItems gives one Nothing entry rather than the row.
                                   Shown.SearchList.ScrollIndex = 5
                                   Items = Shown.SearchList.SelectedItems()
                               End Sub)
            Assert.Equal(New Object() {Nothing}, Items)
        Finally
            ' Closes the search tab even when an assertion fails, since the program stays running
            ' for the other tests of the collection.
            Use.Click(Form, Shown.ButtonClose)
        End Try
    End Sub

    <Fact>
    Public Sub ALinkOverSeveralLinesIsOneLinkDrawnFromTheOffset()
        Dim Label As New Controls.Label
        Label.Size = New Drawing.Size(120, 20)
        ' True makes the whole text one link; at 120 pixels wide it wraps over several lines.
        Label.AddText("walrus walrus walrus walrus walrus walrus walrus", True)
        Dim Clicked As New List(Of String)
        AddHandler Label.OnTextClicked, Sub(S, Text, Index) Clicked.Add(Text)
        Using Picture As New Drawing.Bitmap(300, 200), G As Drawing.Graphics = Drawing.Graphics.FromImage(Picture)
            ' Painting at X 50 lays out the link's rectangles, one per line, each starting at the
            ' offset.
            Label.PaintMe(G, New Drawing.Point(50, 0))
        End Using
        Dim Spots As New List(Of Drawing.Rectangle)
        For Each Link As Object In DirectCast(TransferTests.Field(Label, "MyClickableText"), ArrayList)
            Spots.Add(DirectCast(Link.GetType.GetField("Position").GetValue(Link), Drawing.Rectangle))
        Next
        Assert.True(Spots.Count > 2)
        Assert.All(Spots, Sub(Spot) Assert.Equal(50, Spot.X))
        Dim MouseUp As Reflection.MethodInfo = GetType(Controls.Label).GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        For Each Spot As Drawing.Rectangle In Spots
            ' A click 2 pixels inside each rectangle goes through OnMouseUp, and every one reports
            ' the whole text, not just its line's part.
            MouseUp.Invoke(Label, New Object() {New MouseEventArgs(MouseButtons.Left, 1, Spot.X + 2, Spot.Y + 2, 0)})
        Next
        Assert.All(Clicked, Sub(Text) Assert.Equal("walrus walrus walrus walrus walrus walrus walrus", Text))
        Assert.Equal(Spots.Count, Clicked.Count)
    End Sub

    <Fact>
    Public Sub ASearchStopsAfterMaxTimeOrPastMaxResults()
        Dim Stops As Integer
        Try
            ' 1000 ms, so the 1100 ms sleep below takes the search past MaxTime.
            SettingsService.ReadWrite("Search.MaxTime", "1000")
            Dim Timed As ClassSearch = NewSearch()
            AddHandler Timed.SearchStopped, Sub(S) Stops += 1
            Timed.Process()
            Assert.NotEqual(ClassSearch.SearchStates.Stopped, Timed.MySearchState)
            Threading.Thread.Sleep(1100)
            Timed.Process()
            ' A second Process after the stop does not raise SearchStopped again, so Stops stays
            ' 1.
            Timed.Process()
            Assert.Equal(ClassSearch.SearchStates.Stopped, Timed.MySearchState)
            Assert.Equal(1, Stops)
            ' Search More: the time runs again.
            Timed.ContinueSearch()
            Timed.Process()
            Assert.NotEqual(ClassSearch.SearchStates.Stopped, Timed.MySearchState)

            SettingsService.ReadWrite("Search.MaxTime", "600000")
            SettingsService.ReadWrite("Search.MaxResults", "2")
            Dim Counted As ClassSearch = NewSearch()
            Dim P As ClassPacket = QH2(Counted)
            DN(Hit(P, "sha1", Bytes(20, 1)), "a.txt", 1)
            DN(Hit(P, "sha1", Bytes(20, 2)), "b.txt", 1)
            ' Its name echoes the query, so it is fake and does not count; a.txt and b.txt make 2,
            ' which is not past 2.
            DN(Hit(P, "sha1", Bytes(20, 3)), "walrus -\.txt", 1)
            Deliver(Counted, P)
            Counted.Process()
            ' Two hits are not past MaxResults, and a fake one does not count.
            Assert.NotEqual(ClassSearch.SearchStates.Stopped, Counted.MySearchState)
            P = QH2(Counted)
            DN(Hit(P, "sha1", Bytes(20, 4)), "c.txt", 1)
            Deliver(Counted, P)
            ' c.txt brings the count to 3, past a MaxResults of 2, so this Process stops the
            ' search.
            Counted.Process()
            Assert.Equal(ClassSearch.SearchStates.Stopped, Counted.MySearchState)
        Finally
            ' Puts both settings back for the other tests on the shared running program.
            SettingsService.ReadWrite("Search.MaxTime", "600000")
            SettingsService.ReadWrite("Search.MaxResults", "100")
        End Try
    End Sub

End Class
