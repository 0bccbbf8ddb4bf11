Imports DalbeBex

''' <summary>
''' The upload server, THEX, the transfer settings and keeping awake, each on a program started
''' through Main, with a folder shared through the library.
''' </summary>
<Collection("Program")>
Public Class UploadTests

    Private Shared ReadOnly ShareFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "dalbebex-share-6")

    ''' <summary>
    ''' The upload server's address: NetCore.Port on the address this machine's name resolves to.
    ''' </summary>
    Private Shared Function Server() As Net.IPEndPoint
        ' Takes the first address that this machine's name resolves to and the port stored as a
        ' string setting; Integer.Parse throws if that setting is not a whole number.
        Return New Net.IPEndPoint(Net.Dns.GetHostEntry(Net.Dns.GetHostName).AddressList(0), Integer.Parse(SettingsService.ReadWrite("NetCore.Port")))
    End Function

    Private Shared Function Sha1Urn(ByVal Data() As Byte) As String
        Return "urn:sha1:" & ConvertBase.ToBase32String(Security.Cryptography.SHA1.Create().ComputeHash(Data))
    End Function

    ''' <summary>
    ''' Shares a folder holding one file of Size random bytes, waits until the library has hashed
    ''' it (both hashes) and returns the library's file.
    ''' </summary>
    Private Shared Function Share(ByVal Name As String, ByVal Size As Integer, ByRef Data() As Byte) As Library.File
        ' The folder is emptied and recreated, so the library sees only the file written below.
        If IO.Directory.Exists(ShareFolder) Then IO.Directory.Delete(ShareFolder, True)
        IO.Directory.CreateDirectory(ShareFolder)
        ' ReDim takes the upper bound, so Size - 1 gives exactly Size bytes.
        ReDim Data(Size - 1)
        ' Seeding with Size makes the bytes the same on every run for a given size.
        Dim Rnd As New Random(Size)
        Rnd.NextBytes(Data)
        IO.File.WriteAllBytes(IO.Path.Combine(ShareFolder, Name), Data)
        LibraryService.AddFolder(ShareFolder)
        Dim Urn As New URN(Sha1Urn(Data))
        ' Both the entry and its TTR must exist before the file counts as hashed; the assertion
        ' fails the test if that takes more than 60 seconds.
        Assert.True(User.WaitFor(Function() LibraryService.GetFileByURN(Urn) IsNot Nothing AndAlso LibraryService.GetFileByURN(Urn).TTR IsNot Nothing, 60))
        Return LibraryService.GetFileByURN(Urn)
    End Function

    Private Shared Sub Unshare()
        If LibraryService.GetFolder(IO.Path.GetFullPath(ShareFolder)) IsNot Nothing Then LibraryService.RemoveFolder(IO.Path.GetFullPath(ShareFolder))
        IO.Directory.Delete(ShareFolder, True)
    End Sub

    Private Shared Function Slice(ByVal Data() As Byte, ByVal Low As Integer, ByVal High As Integer) As Byte()
        ' Both bounds are inclusive, as in an HTTP byte range: Low 100 and High 199 take 100
        ' bytes.
        Return Data.Skip(Low).Take(High - Low + 1).ToArray
    End Function

    <Fact>
    Public Sub UploadServerAnswersWithTheFileItsRangesAndQueuesASecondDownloader()
        TransferTests.ClearFolders()
        Dim Form As FormMain = TransferTests.Start()
        Try
            Dim Data() As Byte = Nothing
            Share("s.bin", 40000, Data)
            Dim Path As String = "/uri-res/N2R?" & Sha1Urn(Data)

            Dim Whole As Http = Http.Get(Server, Path)
            Assert.Equal(200, Whole.Status)
            Assert.Equal("40000", Whole.Headers("Content-Length"))
            Assert.Equal("application/octet-stream", Whole.Headers("Content-Type"))
            ' A bitprint URN starts with the same Base32 SHA-1, then a dot before its second hash.
            Assert.StartsWith("urn:bitprint:" & Sha1Urn(Data).Substring(9) & ".", Whole.Headers("X-Content-URN"))
            Assert.Equal(Data, Whole.Body)

            Dim Part As Http = Http.Get(Server, Path, "Range: bytes=100-199")
            Assert.Equal(206, Part.Status)
            Assert.Equal("bytes 100-199/40000", Part.Headers("Content-Range"))
            Assert.Equal(Slice(Data, 100, 199), Part.Body)

            ' A suffix range counts back from the end: 40000 - 300 = 39700, up to the last byte,
            ' 39999.
            Dim Tail As Http = Http.Get(Server, Path, "Range: bytes=-300")
            Assert.Equal(206, Tail.Status)
            Assert.Equal("bytes 39700-39999/40000", Tail.Headers("Content-Range"))
            Assert.Equal(Slice(Data, 39700, 39999), Tail.Body)

            ' An end past the file is cut to the last byte, so 39990-50000 yields 39990-39999.
            Dim Open As Http = Http.Get(Server, Path, "Range: bytes=39990-50000")
            Assert.Equal("bytes 39990-39999/40000", Open.Headers("Content-Range"))
            ' A start equal to the size lies wholly outside the file and is refused with 416.
            Assert.Equal(416, Http.Get(Server, Path, "Range: bytes=40000-").Status)
            ' A sha1 URN other than the shared file's must get 404.
            Assert.Equal(404, Http.Get(Server, "/uri-res/N2R?urn:sha1:3I42H3S6NNFQ2MSVX7XZKYAYSCX5QBYJ").Status)

            ' A GIV line that no download here waits for is read whole and hung up on.
            Using Giver As New Net.Sockets.TcpClient
                Giver.Connect(Server)
                ' Sends "GIV 0:" with a random 32-character upper-case GUID, ended by two line
                ' feeds.
                Dim Giv() As Byte = Text.Encoding.ASCII.GetBytes("GIV 0:" & Guid.NewGuid.ToString("N").ToUpper & vbLf & vbLf)
                Giver.GetStream.Write(Giv, 0, Giv.Length)
                ' Poll takes microseconds, so this waits up to 10 seconds; a readable socket
                ' followed by a Read of 0 bytes means the server closed it.
                Assert.True(Giver.Client.Poll(10000000, Net.Sockets.SelectMode.SelectRead))
                Assert.Equal(0, Giver.GetStream.Read(New Byte(0) {}, 0, 1))
            End Using
            ' After the hang-up the server still serves the file in full.
            Assert.Equal(Data, Http.Get(Server, Path).Body)

            ' At 128 Kbps the whole file takes more than two seconds: meanwhile a second
            ' downloader is queued, and the uploads list and Home show both.
            Using First As New Http(Server), Second As New Http(Server)
                First.Send(Path)
                ' Reaches the uploads list through private fields by reflection.
                Dim List As Controls.AdvListView.AdvListView3 = DirectCast(TransferTests.Field(TransferTests.Field(Form, "UploadHelper"), "AListViewUploads"), Controls.AdvListView.AdvListView3)
                Assert.True(User.WaitFor(Function() TransferTests.ListRow(Form, List, 0).SequenceEqual({"TransferTests", "Uploading", "s.bin"}), 10))
                Second.Send(Path, "Connection: Keep-Alive")
                ' Receive reads one response and returns False when the server closes instead of
                ' answering.
                Assert.True(Second.Receive())
                Assert.Equal(503, Second.Status)
                Assert.Equal("position=1,length=1,pollMin=30,pollMax=60", Second.Headers("X-Queue"))
                Assert.Equal({"TransferTests", "Queued 1", "s.bin"}, TransferTests.ListRow(Form, List, 1))
                Assert.Contains("uploading 2 files", TransferTests.HomeText(Form, "UploadLabel"))
                ' A poll before pollMin loses the place: the server hangs up.
                Second.Send(Path, "Connection: Keep-Alive")
                Assert.False(Second.Receive())
                Assert.True(First.Receive())
                Assert.Equal(Data, First.Body)
            End Using
            ' Once both downloaders are done or dropped, Home goes back to "not uploading"
            ' (default 30-second wait).
            Assert.True(User.WaitFor(Function() TransferTests.HomeText(Form, "UploadLabel").Contains("not uploading")))
        Finally
            Unshare()
            Program.Quit(Form)
        End Try
    End Sub

    <Fact>
    Public Sub ThexTreeComesAsDimeAgainstWhichPartsAreChecked()
        TransferTests.ClearFolders()
        Dim Form As FormMain = TransferTests.Start()
        Try
            Dim Data() As Byte = Nothing
            Dim Shared_ As Library.File = Share("t.bin", 100000, Data)
            ' Asks for the tree of the library's TTR, cut to depth 5.
            Dim Answer As Http = Http.Get(Server, "/gnutella/thex/v1?" & Shared_.TTR.ToString & "&depth=5")
            Assert.Equal(200, Answer.Status)
            Assert.Equal("application/dime", Answer.Headers("Content-Type"))

            Dim Thex As New Transfers.THEX.THEX
            ' Parses the DIME reply into the size, the depth and the tree hashes.
            Dim Result As Transfers.THEX.THEX.THEXResultStruct = Thex.ParseDIME(New IO.MemoryStream(Answer.Body))
            Assert.True(Result.IsValid)
            Assert.Equal(100000L, Result.Size)
            Assert.Equal(5, Result.TreeDepth)

            ' As a download does: the tree is taken under the known root, then the data is
            ' checked against it; a changed block fails, the rest passes.
            Dim Changed() As Byte = DirectCast(Data.Clone, Byte())
            ' Flips the lowest bit of one byte, so exactly one block differs from the shared file.
            Changed(50000) = CByte(Changed(50000) Xor 1)
            Dim Invalid As New List(Of String)
            Dim Tree As New Hash.Tiger.Tree(Changed.Length, New IO.MemoryStream(Changed))
            ' Records each part the tree rejects as "low-high".
            AddHandler Tree.InvalidatePart, Sub(Range) Invalid.Add(Range.Low & "-" & Range.High)
            ' The library's own root must be set first: the server's tree is accepted below only
            ' if it matches that root.
            Tree.SetRootHash(Shared_.TTR.URNBytes)
            Assert.True(Tree.SetValidHashes(Result.TheTTree))
            ' Hashing the changed data must fail because one block differs from the tree.
            Assert.False(Tree.Hash())
            Assert.Equal(1, Invalid.Count)
            Dim Bad() As Long = Invalid(0).Split("-"c).Select(Function(S) Long.Parse(S)).ToArray
            ' The rejected range must hold byte 50000 and span less than 100000 \ 8 = 12500 bytes.
            Assert.True(Bad(0) <= 50000 And Bad(1) >= 50000 And Bad(1) - Bad(0) < 100000 \ 8)

            ' Same steps on the original bytes: every block matches, so Hash returns True.
            Tree = New Hash.Tiger.Tree(Data.Length, New IO.MemoryStream(Data))
            Tree.SetRootHash(Shared_.TTR.URNBytes)
            Assert.True(Tree.SetValidHashes(Result.TheTTree))
            Assert.True(Tree.Hash())

            ' A range of the tree is that range of it.
            Dim Part As Http = Http.Get(Server, "/gnutella/thex/v1?" & Shared_.TTR.ToString & "&depth=5", "Range: bytes=100-199")
            Assert.Equal(206, Part.Status)
            Assert.Equal(Slice(Answer.Body, 100, 199), Part.Body)

            ' With the leaves in the tree (depth 9, as the server offers it), the data is still
            ' hashed and checked against them.
            Result = New Transfers.THEX.THEX().ParseDIME(New IO.MemoryStream(Http.Get(Server, "/gnutella/thex/v1?" & Shared_.TTR.ToString & "&depth=9").Body))
            ' Changed is a clone, so Given Is Data is True only for the original array, the one
            ' run that must pass.
            For Each Given() As Byte In {Changed, Data}
                Tree = New Hash.Tiger.Tree(Given.Length, New IO.MemoryStream(Given))
                Tree.SetRootHash(Shared_.TTR.URNBytes)
                Assert.True(Tree.SetValidHashes(Result.TheTTree))
                Assert.Equal(Given Is Data, Tree.Hash())
            Next
        Finally
            Unshare()
            Program.Quit(Form)
        End Try
    End Sub

    <Fact>
    Public Sub ADownloaderThatFallsSilentLosesItsConnection()
        TransferTests.ClearFolders()
        Dim Form As FormMain = TransferTests.Start()
        Try
            Dim Data() As Byte = Nothing
            Share("q.bin", 4000000, Data)
            ' A raw request that says it is G2, written straight to sockets rather than through
            ' Http.
            Dim Ask() As Byte = Text.Encoding.ASCII.GetBytes("GET /uri-res/N2R?" & Sha1Urn(Data) & " HTTP/1.1" & vbCrLf & "X-Features: g2/1.0" & vbCrLf & vbCrLf)
            ' A speed this high keeps the server's own limit out of the way, so only the client's
            ' silence stops the upload.
            SettingsService.ReadWrite("Transfers.Uploads.Speed", "100000")
            ' One that stops halfway through its request, and one that stops reading the file: the
            ' server hangs up on the first after 15 seconds, and gives up the upload after 30.
            Using Halfway As New Net.Sockets.TcpClient, Stalled As New Net.Sockets.TcpClient
                Halfway.Connect(Server)
                ' Only the first 20 bytes go out, leaving the request unfinished.
                Halfway.GetStream.Write(Ask, 0, 20)
                ' A small receive buffer makes the server's sends back up soon once this client
                ' stops reading.
                Stalled.ReceiveBufferSize = 4096
                Stalled.Connect(Server)
                Stalled.GetStream.Write(Ask, 0, Ask.Length)
                Assert.True(User.WaitFor(Function() TransferTests.HomeText(Form, "UploadLabel").Contains("You are uploading"), 10), "no upload")
                ' Waits up to 40 seconds for the server to close the half-sent request.
                Assert.True(Halfway.Client.Poll(40000000, Net.Sockets.SelectMode.SelectRead), "no hang-up")
                Assert.Equal(0, Halfway.GetStream.Read(New Byte(0) {}, 0, 1))
                ' Allows 45 seconds for the stalled upload to be given up; the message shows
                ' Home's text on failure.
                Assert.True(User.WaitFor(Function() TransferTests.HomeText(Form, "UploadLabel").Contains("not uploading"), 45), TransferTests.HomeText(Form, "UploadLabel"))
            End Using
        Finally
            ' Puts the speed back for later tests, even after a failed assertion.
            SettingsService.ReadWrite("Transfers.Uploads.Speed", "128")
            Unshare()
            Program.Quit(Form)
        End Try
    End Sub

    <Fact>
    Public Sub TransferSettingsApplyAtOnceAndSurviveARestart()
        TransferTests.ClearFolders()
        Dim Form As FormMain = TransferTests.Start()
        Dim Page As Object = TransferTests.Field(Form, "SettingsTransfersHelper")
        Dim Numbers() As String = {"MyMaxDLSes", "MyMaxDLCon", "MyMaxQueuedCon", "MyULSpeed", "MyWWWCons"}
        Dim Checks() As String = {"MyIsNonG2", "MyIsTHEX", "MyIsTigerRealTime"}
        Try
            Dim Data() As Byte = Nothing
            Share("u.bin", 48000, Data)
            Dim Path As String = "/uri-res/N2R?" & Sha1Urn(Data)
            Dim Watch As Stopwatch = Stopwatch.StartNew
            Assert.Equal(Data, Http.Get(Server, Path).Body)
            ' If the speed is 128000 bits a second, 48000 bytes (384000 bits) take three seconds,
            ' above the 2.5 checked here.
            Assert.True(Watch.Elapsed.TotalSeconds > 2.5, "128 Kbps")

            TransferTests.GoTo_(Form, "Settings", "Transfers")
            ' The controls belong to the UI thread, so they are set through Invoke.
            Form.Invoke(Sub()
                            For I As Integer = 0 To Numbers.Length - 1
                                DirectCast(TransferTests.Field(Page, Numbers(I)), NumericUpDown).Value = New Decimal() {3, 6, 20, 100000, 5}(I)
                            Next
                            For Each Name As String In Checks
                                DirectCast(TransferTests.Field(Page, Name), CheckBox).Checked = False
                            Next
                        End Sub)
            User.Tap(Form, "Apply")
            ' Apply takes effect asynchronously; the stored speed is the sign that it has.
            Assert.True(User.WaitFor(Function() SettingsService.ReadWrite("Transfers.Uploads.Speed") = "100000"))
            ' MaxDownloads is read from the service by reflection and must equal the first value
            ' set.
            Assert.Equal(3, CInt(TransferTests.Field(TransferService, "MaxDownloads")))
            ' No longer to clients that do not say they are G2, and at once at the new speed.
            Assert.Equal(403, Http.Get(Server, Path).Status)
            Watch.Restart()
            Assert.Equal(Data, Http.Get(Server, Path, "X-Features: g2/1.0").Body)
            ' At the new speed the same 48000 bytes must come in well under the earlier three
            ' seconds.
            Assert.True(Watch.Elapsed.TotalSeconds < 1.5, "100000 Kbps")
            ' With MyIsTHEX unchecked, the tree is no longer served.
            Assert.Equal(404, Http.Get(Server, "/gnutella/thex/v1?" & LibraryService.GetFileByURN(New URN(Sha1Urn(Data))).TTR.ToString & "&depth=5", "X-Features: g2/1.0").Status)
            ' Quitting and starting again proves that the values came from stored settings, not
            ' from the open form.
            Unshare()
            Program.Quit(Form)

            Form = TransferTests.Start()
            Page = TransferTests.Field(Form, "SettingsTransfersHelper")
            Form.Invoke(Sub()
                            ' NumericUpDown values are Decimal, so the expected values are written
                            ' as Decimal literals.
                            Assert.Equal({3D, 6D, 20D, 100000D, 5D}, Numbers.Select(Function(Name) DirectCast(TransferTests.Field(Page, Name), NumericUpDown).Value))
                            Assert.All(Checks, Sub(Name) Assert.False(DirectCast(TransferTests.Field(Page, Name), CheckBox).Checked))
                        End Sub)
            ' With MyIsTigerRealTime off, a new tree reports that it does not hash in real time.
            Assert.False(New Hash.Tiger.Tree(1, New IO.MemoryStream(New Byte(0) {})).IsThisRealTime)
        Finally
            ' Back to the defaults, as a user would set them.
            TransferTests.GoTo_(Form, "Settings", "Transfers")
            ' Restores the value at each index of Numbers and checks every box again, so later
            ' tests see defaults.
            Form.Invoke(Sub()
                            For I As Integer = 0 To Numbers.Length - 1
                                DirectCast(TransferTests.Field(Page, Numbers(I)), NumericUpDown).Value = New Decimal() {2, 4, 16, 128, 3}(I)
                            Next
                            For Each Name As String In Checks
                                DirectCast(TransferTests.Field(Page, Name), CheckBox).Checked = True
                            Next
                        End Sub)
            User.Tap(Form, "Apply")
            ' The result is not asserted here, so a slow Apply does not hide an earlier failure.
            User.WaitFor(Function() SettingsService.ReadWrite("Transfers.Uploads.Speed") = "128")
            If IO.Directory.Exists(ShareFolder) Then Unshare()
            Program.Quit(Form)
        End Try
    End Sub

End Class
