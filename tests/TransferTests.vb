Imports DalbeBex
Imports DalbeBex.Transfers.Downloads
Imports System.Reflection

''' <summary>
''' The transfer jobs, each on a program started through Main, as a user does them, with nginx on
''' 127.0.0.1:18461 as the web site.
''' </summary>
<Collection("Program")>
Public Class TransferTests

    ''' <summary>
    ''' The late site in the URL test listens on WebPort + 1.
    ''' </summary>
    Const WebPort As Integer = 18461

#Region "Helpers"

    Friend Shared Function Field(ByVal Owner As Object, ByVal Name As String) As Object
        ' Public and non-public instance fields are both found, but only on the object's own type,
        ' not private fields of its base classes. A wrong name fails with a null reference.
        Return Owner.GetType.GetField(Name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(Owner)
    End Function

    Private Shared Function Helper(ByVal Form As FormMain) As GUIHelpers.DownloadHelper
        ' This is the form's private download helper, which holds the downloads list.
        Return DirectCast(Field(Form, "DownloadHelper"), GUIHelpers.DownloadHelper)
    End Function

    Private Shared Function AppFolder(ByVal Name As String) As String
        Return IO.Path.Combine(Program.AppDir, Name)
    End Function

    ''' <summary>
    ''' No download left from an earlier run: the temp and download folders start empty.
    ''' </summary>
    Friend Shared Sub ClearFolders()
        For Each Name As String In New String() {"Temp", "Downloads"}
            ' The folders are deleted with their contents, and the program then starts without
            ' them.
            If IO.Directory.Exists(AppFolder(Name)) Then IO.Directory.Delete(AppFolder(Name), True)
        Next
    End Sub

    ''' <summary>
    ''' Program.Start returns once ServicesLoaded is set, while Load may still run on; a call
    ''' invoked meanwhile can run inside it (an Invoke on the form's own thread runs those waiting)
    ''' and be undone by Load's last step. This waits until Load has returned.
    ''' </summary>
    Friend Shared Function Start() As FormMain
        Dim Form As FormMain = Program.Start()
        Assert.True(User.WaitFor(Function()
                                     Dim InLoad As Boolean
                                     ' Invoke runs on the form's thread. The stack trace shows
                                     ' FormMain_Load only while Load is still running there.
                                     Form.Invoke(Sub() InLoad = New StackTrace().ToString.Contains("FormMain_Load"))
                                     Return Not InLoad
                                 End Function))
        Return Form
    End Function

    Friend Shared Sub GoTo_(ByVal Form As FormMain, ByVal Top As String, ByVal Area As String)
        ' The chain is Go, then Top, then Area, the same path SwitchToArea takes through the Go
        ' menu.
        Dim Menu As New UIHelpers.Go.MenuArea("Go")
        Menu.Child = New UIHelpers.Go.MenuArea(Top)
        Menu.Child.Child = New UIHelpers.Go.MenuArea(Area)
        ' The switch runs on the UI thread, and Invoke waits for it to finish.
        Form.Invoke(Sub() Form.GoHelper.SwitchToArea(Menu))
    End Sub

    ''' <summary>
    ''' Transfers > Downloads > Add Download > URL (or Extract), the address typed, Ok.
    ''' </summary>
    Private Shared Sub AddDownload(ByVal Form As FormMain, ByVal Choice As String, ByVal Url As String)
        GoTo_(Form, "Transfers", "Downloads")
        User.Tap(Form, "Add Download")
        User.Tap(Form, Choice)
        User.Type(Form, Url)
        ' Choice picks URL or Extract in the Add Download menu.
        User.Tap(Form, "Ok")
    End Sub

    Private Shared Function Session(ByVal Name As String) As DownloadSession
        ' The first session with this file name is returned. Sessions without a file are skipped,
        ' and Nothing means none.
        For I As Integer = 0 To TransferService.GetDLSesCount - 1
            Dim TheSession As DownloadSession = TransferService.GetDLSesAt(I)
            If TheSession.MyFile IsNot Nothing AndAlso TheSession.MyFile.FileName = Name Then Return TheSession
        Next
        Return Nothing
    End Function

    Private Shared Function Done(ByVal Name As String) As Boolean
        Dim TheSession As DownloadSession = Session(Name)
        ' Done needs both the session's AllDone and the file in Downloads, so a finished session
        ' whose file has not been moved yet does not count.
        Return TheSession IsNot Nothing AndAlso TheSession.AllDone AndAlso IO.File.Exists(IO.Path.Combine(AppFolder("Downloads"), Name))
    End Function

    ''' <summary>
    ''' The texts of a list's row Index as the list gets them, or an empty array.
    ''' </summary>
    Friend Shared Function ListRow(ByVal Form As FormMain, ByVal List As Controls.AdvListView.AdvListView3, ByVal Index As Integer) As String()
        ' An empty array is the answer for a row past the end.
        Dim Texts As String() = {}
        Form.Invoke(Sub()
                        Dim Dispatcher As Controls.Dispatchers.Dispatcher = DirectCast(Field(List, "MyDispatcher"), Controls.Dispatchers.Dispatcher)
                        Dim TheEntry As Controls.AdvListView.Entry
                        ' An index at or past TotalCount leaves Texts empty.
                        If DirectCast(Field(List, "MyEntries"), Controls.AdvListView.Entries).TotalCount <= Index Then Exit Sub
                        ' A list with a dispatcher takes its entries from it. Otherwise the list's
                        ' GetItem delegate is called.
                        If Dispatcher IsNot Nothing Then
                            TheEntry = DirectCast(Dispatcher.GetItemAt(Index), Controls.AdvListView.Entry)
                        Else
                            TheEntry = DirectCast(Field(List, "GetItem"), Controls.AdvListView.AdvListView3.GetItemDelFunc)(Index)
                        End If
                        ' A cell without text gives "", so the array keeps one string per cell.
                        Texts = TheEntry.Cells.Select(Function(Cell) If(Cell.TextCell Is Nothing, "", Cell.TextCell.Text)).ToArray
                    End Sub)
        Return Texts
    End Function

    Private Shared Function Row(ByVal Form As FormMain, ByVal Index As Integer) As String()
        Dim Texts As String() = ListRow(Form, Helper(Form).AListViewDownloads, Index)
        ' Four empty cells stand in for a missing row, so callers can index up to 3 safely.
        Return If(Texts.Length = 0, New String() {"", "", "", ""}, Texts)
    End Function

    ''' <summary>
    ''' One of Home's summary labels as it reads on screen.
    ''' </summary>
    Friend Shared Function HomeText(ByVal Form As FormMain, ByVal LabelName As String) As String
        Dim Text As String = ""
        Form.Invoke(Sub()
                        ' HomeHelper's label keeps its text as pieces, and joining them gives the
                        ' text as drawn.
                        For Each Piece As Controls.Label.TextEntreeStruct In DirectCast(Field(Field(Field(Form, "HomeHelper"), LabelName), "MyText"), ArrayList)
                            Text &= Piece.Text
                        Next
                    End Sub)
        Return Text
    End Function

#End Region

    <Fact>
    Public Sub DownloadByUrlComesOverSeveralRangedConnections()
        ClearFolders()
        Using Site As New WebSite(WebPort)
            ' The file is 3 MB, large enough to be fetched in several parts.
            Dim Data() As Byte = Site.AddFile("big.bin", 3 * 1024 * 1024, 1)
            Dim Form As FormMain = Start()
            Try
                ' The ftp scheme is refused as an invalid URL.
                AddDownload(Form, "URL", "ftp://127.0.0.1:" & WebPort & "/big.bin")
                Assert.Contains("Invalid URL", User.Message(Form))
                ' Longer than a DNS name may be: the resolver refuses it without asking anyone.
                Dim Label As New String("x"c, 60)
                AddDownload(Form, "URL", "http://" & String.Join(".", Label, Label, Label, Label, Label) & ".test/big.bin")
                Assert.Contains("Unable to resolve", User.Message(Form))
                ' Neither refused address made a download session.
                Assert.Equal(0, TransferService.GetDLSesCount)

                AddDownload(Form, "URL", Site.Url("big.bin"))
                Assert.True(User.WaitFor(Function() Done("big.bin"), 120))
                Assert.Equal(Data, IO.File.ReadAllBytes(IO.Path.Combine(AppFolder("Downloads"), "big.bin")))
                ' Every request asked for a range, over more than one connection.
                Dim Requests() As String = Site.Requests()
                ' Each log line starts with a client port and the range. A 206 answer means every
                ' request was served in part.
                Assert.All(Requests, Sub(Line) Assert.Matches("^\d+ bytes=\d+-\d+ 206 ", Line))
                ' The client port is the first field. Two or more ports means two or more
                ' connections.
                Assert.True(Requests.Select(Function(Line) Line.Split(" "c)(0)).Distinct.Count >= 2)
                Dim Cells() As String = Row(Form, 0)
                ' Cell 2 is skipped. Cell 3 must read 100%.
                Assert.Equal(New String() {"big.bin", "3MB", "100%"}, {Cells(0), Cells(1), Cells(3)})
                Assert.Contains("1 file", HomeText(Form, "DownloadLabel"))

                ' Added while its site is down: the refused source is asked again once it is up.
                AddDownload(Form, "URL", "http://127.0.0.1:" & WebPort + 1 & "/late.bin")
                ' The pause lets the program try and fail before the site comes up.
                Threading.Thread.Sleep(3000)
                Using Late As New WebSite(WebPort + 1)
                    Data = Late.AddFile("late.bin", 1000, 10)
                    Assert.True(User.WaitFor(Function() Done("late.bin"), 30))
                End Using
                ' Data now holds late.bin's bytes, compared after the late site is gone.
                Assert.Equal(Data, IO.File.ReadAllBytes(IO.Path.Combine(AppFolder("Downloads"), "late.bin")))
            Finally
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ExtractListsThePageLinksAndDownloadsOne()
        ClearFolders()
        Using Site As New WebSite(WebPort)
            Site.AddFile("a.bin", 1000, 2)
            Dim Data() As Byte = Site.AddFile("files/b.bin", 70000, 3)
            ' The page links one file relative to the page and one from the site root.
            IO.File.WriteAllText(IO.Path.Combine(Site.Root, "index.html"), "<html><body><p>Files</p><a href=""a.bin"">A</a> <a href=""/files/b.bin"">B</a></body></html>")
            Dim Form As FormMain = Start()
            Try
                AddDownload(Form, "Extract", Site.Url("index.html"))
                User.Tap(Form, "Links found: 2")
                Dim Panel As Panel = Nothing
                ' The extract results are on the only visible panel.
                Form.Invoke(Sub() Panel = Form.Controls.OfType(Of Panel).Single(Function(P) P.Visible))
                ' The list is the panel's second control.
                Dim List As Controls.AdvListView.AdvListView3 = DirectCast(Panel.Controls(1), Controls.AdvListView.AdvListView3)
                ' Row 1 is B, and its link resolves to the full URL from the root path.
                Assert.Equal(New String() {"b.bin", Site.Url("files/b.bin")}, ListRow(Form, List, 1))

                User.TapRow(Form, List, 1)
                User.Tap(Form, "Download")
                Assert.Contains("Download started", User.Message(Form))
                Assert.True(User.WaitFor(Function() Done("b.bin"), 60))
                Assert.Equal(Data, IO.File.ReadAllBytes(IO.Path.Combine(AppFolder("Downloads"), "b.bin")))

                ' Closing removes the extract panel and goes back to Downloads.
                User.Tap(Form, "Close")
                Assert.True(User.WaitFor(Function()
                                             Dim Gone As Boolean
                                             Form.Invoke(Sub() Gone = Not Form.Controls.Contains(Panel) AndAlso Form.PanelDownloads.Visible)
                                             Return Gone
                                         End Function))
                Dim Transfers As UIHelpers.Go.Area = DirectCast(Form.GoHelper.MyGoArea.SubAreas(2), UIHelpers.Go.Area)
                ' SubAreas(2) is Transfers. After the close it holds only its 2 areas again.
                Assert.Equal(2, Transfers.SubAreas.Count)
            Finally
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CancelTakesTheDownloadOffTheListAndDeletesItsTempFile()
        ClearFolders()
        Using Site As New WebSite(WebPort)
            Site.AddFile("slow/c.bin", 3 * 1024 * 1024, 4)
            Site.AddFile("f.bin", 1000, 9)
            Dim Form As FormMain = Start()
            Try
                ' A finished download leaves the list, and its file stays.
                AddDownload(Form, "URL", Site.Url("f.bin"))
                ' f.bin is small, so it finishes before Cancel is tapped.
                Assert.True(User.WaitFor(Function() Done("f.bin")))
                User.TapRow(Form, Helper(Form).AListViewDownloads, 0)
                User.Tap(Form, "Cancel")
                Assert.True(User.WaitFor(Function() TransferService.GetDLSesCount = 0))
                ' Cancelling a finished download leaves its file in Downloads.
                Assert.True(IO.File.Exists(IO.Path.Combine(AppFolder("Downloads"), "f.bin")))

                AddDownload(Form, "URL", Site.Url("slow/c.bin"))
                Dim TempFile As String = IO.Path.Combine(AppFolder("Temp"), "c.bin")
                ' Some progress guarantees the temp file exists before Cancel is tapped.
                Assert.True(User.WaitFor(Function() Session("c.bin") IsNot Nothing AndAlso Session("c.bin").MyStatus.DownloadedPercent > 0))
                Assert.True(IO.File.Exists(TempFile))

                User.TapRow(Form, Helper(Form).AListViewDownloads, 0)
                User.Tap(Form, "Cancel")
                ' Both the session count and the list must reach zero. An empty row reads "" in
                ' cell 0.
                Assert.True(User.WaitFor(Function() TransferService.GetDLSesCount = 0 AndAlso Row(Form, 0)(0) = ""))
                Assert.False(IO.File.Exists(TempFile))
            Finally
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DownloadGoesOnAfterExitAndRestartFromItsValidParts()
        ClearFolders()
        Using Site As New WebSite(WebPort)
            Dim Data() As Byte = Site.AddFile("slow/d.bin", 2 * 1024 * 1024, 5)
            Dim Form As FormMain = Start()
            Dim Valid As Integer
            Try
                AddDownload(Form, "URL", Site.Url("slow/d.bin"))
                ' At least 128 KB must be valid before quitting, so the restart has something to
                ' keep.
                Assert.True(User.WaitFor(Function() Session("d.bin") IsNot Nothing AndAlso Session("d.bin").MyFile.ValidParts.Length >= 128 * 1024))
            Finally
                ' Quit is asserted in Finally, so a failed quit fails the test.
                Assert.True(Program.Quit(Form))
            End Try
            ' Requests made before the restart are skipped when counting bytes asked for
            ' afterwards.
            Dim Before As Integer = Site.Requests().Length

            Form = Start()
            Try
                ' The session comes back from the saved state alone.
                Assert.NotNull(Session("d.bin"))
                Valid = Session("d.bin").MyFile.ValidParts.Length
                Assert.True(Valid >= 128 * 1024)
                Assert.True(User.WaitFor(Function() Done("d.bin"), 120))
                Assert.Equal(Data, IO.File.ReadAllBytes(IO.Path.Combine(AppFolder("Downloads"), "d.bin")))
                ' After the restart nothing already valid was asked for again.
                Dim Asked As Long = Site.Requests().Skip(Before).Sum(Function(Line)
                                                                         ' Field 1 is "bytes=low-high", and Substring(6)
                                                                         ' drops "bytes=". For example, 131072-196607 counts
                                                                         ' 65536 bytes.
                                                                         Dim Ends() As String = Line.Split(" "c)(1).Substring(6).Split("-"c)
                                                                         Return Long.Parse(Ends(1)) - Long.Parse(Ends(0)) + 1
                                                                     End Function)
                ' The bytes asked for after the restart must not be more than the bytes still
                ' missing.
                Assert.True(Asked <= Data.Length - Valid, Asked & " asked after the restart")
            Finally
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TransfersKeepTheDisplayAwake()
        ClearFolders()
        Using Site As New WebSite(WebPort)
            Site.AddFile("slow/k.bin", 1024 * 1024, 6)
            Dim Form As FormMain = Start()
            Try
                ' The X server's idle time, which the idle timer stand-in resets.
                Dim Idle As Func(Of Integer) = Function()
                                                   ' The program's output is parsed as whole
                                                   ' milliseconds.
                                                   Dim Info As New ProcessStartInfo("xprintidle") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                                                   Using Run As Process = Process.Start(Info)
                                                       Return Integer.Parse(Run.StandardOutput.ReadToEnd.Trim)
                                                   End Using
                                               End Function
                Threading.Thread.Sleep(2000)
                ' The display has been idle for at least 2 seconds before the download starts.
                Assert.True(Idle() >= 2000)
                AddDownload(Form, "URL", Site.Url("slow/k.bin"))
                ' An idle time under 1500 ms means the running download reset it.
                Assert.True(User.WaitFor(Function() Idle() < 1500, 10))
            Finally
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A source that answers 503 with X-Queue: the download shows its place and asks again
    ''' after the mean of pollMin and pollMax (2 s), on the same connection.
    ''' </summary>
    <Fact>
    Public Sub QueuedDownloadShowsItsPlaceAndPollsAtTheMeanTime()
        ClearFolders()
        Using Site As New WebSite(WebPort)
            Dim Form As FormMain = Start()
            Try
                AddDownload(Form, "URL", Site.Url("queue/q.bin"))
                ' Cell 2 shows the queue place that the site answers with.
                Assert.True(User.WaitFor(Function() Row(Form, 0)(2).StartsWith("Queued in 2 of 3"), 20))
                Dim Polls As Func(Of String()) = Function()
                                                     ' The first request's client port marks the
                                                     ' connection. Only requests from that port are
                                                     ' counted as polls.
                                                     Dim Port As String = Site.Requests()(0).Split(" "c)(0)
                                                     Return Site.Requests().Where(Function(Line) Line.StartsWith(Port & " ")).ToArray
                                                 End Function
                Assert.True(User.WaitFor(Function() Polls().Length >= 3, 20))
                ' Field 3 is a time in seconds, parsed with the invariant culture so the decimal
                ' point reads the same everywhere.
                Dim Times() As Double = Polls().Select(Function(Line) Double.Parse(Line.Split(" "c)(3), Globalization.CultureInfo.InvariantCulture)).ToArray
                For I As Integer = 1 To Times.Length - 1
                    ' Each poll must come at least 2 seconds after the one before.
                    Assert.True(Times(I) - Times(I - 1) >= 2, "polled after " & (Times(I) - Times(I - 1)) & " s")
                Next

                ' Once the first in the queue leaves, the next one's place is shown.
                Dim Queue As New Transfers.Downloads.Status
                Dim First As New Transfers.Downloads.Source(Nothing, Now)
                ' The first source is 2 of 3 in the queue and the second is 5 of 9.
                Queue.AddQueued(First, 2, 3)
                Queue.AddQueued(New Transfers.Downloads.Source(Nothing, Now), 5, 9)
                Queue.RemoveQueued(First)
                ' With the first source removed, the lowest place is the other source's 5 of 9.
                Assert.Equal({5, 9}, {Queue.LowestQueuePosition, Queue.LowestQueueLength})
            Finally
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The source names a SHA1 the data does not have: the finished file stays in the temp folder
    ''' as "_BAD_", untrusted, and is not taken up again at the next start.
    ''' </summary>
    <Fact>
    Public Sub FileWhoseSha1DoesNotMatchEndsAsBadInTemp()
        ClearFolders()
        Using Site As New WebSite(WebPort)
            Site.AddFile("bad/e.bin", 100000, 8)
            Dim Form As FormMain = Start()
            Try
                AddDownload(Form, "URL", Site.Url("bad/e.bin"))
                ' The finished session is renamed with the "_BAD_" prefix.
                Assert.True(User.WaitFor(Function() Session("_BAD_e.bin") IsNot Nothing AndAlso Session("_BAD_e.bin").AllDone, 60))
                Assert.True(IO.File.Exists(IO.Path.Combine(AppFolder("Temp"), "_BAD_e.bin")))
                ' A bad file is never moved to Downloads.
                Assert.False(IO.File.Exists(IO.Path.Combine(AppFolder("Downloads"), "e.bin")))
                ' The library keeps it in the temp folder as untrusted.
                Assert.False(LibraryService.GetTempFolder.GetFile("_BAD_e.bin").IsTrusted)
            Finally
                ' Quit must succeed so the next start reads the saved state.
                Assert.True(Program.Quit(Form))
            End Try
            Form = Start()
            Try
                ' The file is still known to the temp folder after the restart.
                Assert.NotNull(LibraryService.GetTempFolder.GetFile("_BAD_e.bin"))
                ' No session is resumed for it.
                Assert.Equal(0, TransferService.GetDLSesCount)
            Finally
                Program.Quit(Form)
            End Try
        End Using
    End Sub

End Class
