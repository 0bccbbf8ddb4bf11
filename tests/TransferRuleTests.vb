Imports DalbeBex
Imports DalbeBex.Transfers
Imports DalbeBex.Transfers.Downloads
Imports DalbeBex.DataStructures.Sets
Imports Dime = OpenNETCF.Web.Services2.Dime

''' <summary>
''' The rules the transfers rest on: Range and Content-Range forms, how parts are split and
''' recorded, and the DIME message of a THEX tree.
''' </summary>
Public Class TransferRuleTests

    Private Shared Function Ranges(ByVal TheSet As ASet) As String
        ' An ASet is written as "low-high" pairs joined by commas, for example "0-14,20-34".
        Return String.Join(",", TheSet.SetRanges.Cast(Of SetRange).Select(Function(R) R.Low & "-" & R.High))
    End Function

    <Fact>
    Public Sub RangeAndContentRangeForms()
        Dim Closed As New Range("bytes=100-199")
        Assert.Equal({100L, 199L}, {Closed.Low, Closed.High})
        Dim Open As New Range("bytes=100-")
        ' The open form has no end, and High is -1.
        Assert.Equal({100L, -1L}, {Open.Low, Open.High})
        ' The suffix form keeps the length in High.
        Dim Suffix As New Range("bytes=-500")
        ' Low is -1 for the suffix form, so it cannot be mistaken for the open form.
        Assert.Equal({-1L, 500L}, {Suffix.Low, Suffix.High})
        Assert.Equal("bytes=-500", Suffix.ToString)
        Dim Several As New Range("bytes=0-9,20-29")
        Assert.True(Several.IsMultiple)
        ' With several ranges, Low and High give the first one, 0-9.
        Assert.Equal({0L, 9L}, {Several.Low, Several.High})

        ' Content-Range is "bytes low-high/length", and is read back from either spelling.
        Assert.Equal("bytes 100-199/40000", New ContentRange(Closed, 40000).ToString)
        ' The content length is High - Low + 1, that is 199 - 100 + 1 = 100.
        Assert.Equal(100L, New ContentRange(Closed, 40000).GetContentLength)
        Dim Read As New ContentRange("bytes 39700-39999/40000")
        Assert.True(Read.IsValid)
        Assert.Equal({39700L, 39999L, 40000L}, {Read.Low, Read.High, Read.Length})
        ' Without a length, the text ends after the range.
        Assert.Equal("bytes 0-9", New ContentRange("bytes 0-9").ToString)
        ' The unsatisfied "*" form and an empty header both give an invalid range.
        Assert.False(New ContentRange("bytes */40000").IsValid)
        Assert.False(New ContentRange("").IsValid)
    End Sub

    <Fact>
    Public Sub PartManagerHandsOutWhatIsNeitherGotNorBeingGot()
        ' The part manager tracks bytes 0 to 999 of a 1000-byte file.
        Dim Parts As New PartManager(1000)
        Dim DoneCount As Integer
        ' The handler counts AllDone raises, so the event can be shown to fire only once.
        AddHandler Parts.AllDone, Sub() DoneCount += 1
        ' All stands for a source that has the whole file.
        Dim All As New ASet
        All.SetRanges.Add(New SetRange(0, 999))

        ' A first part is cut to the initial size of a source, 64 KB.
        Dim Speed As New SourceSpeed
        ' The request for a million bytes is cut to 65536, which is 0 to 65535.
        Dim Big As SetRange = Speed.UpdatePartSize(New SetRange(0, 999999))
        Assert.Equal({0L, 65535L}, {Big.Low, Big.High})

        Parts.AddGetting(New SetRange(0, 99))
        Parts.AddGot(New SetRange(300, 399))
        Dim NextPart As SetRange = Parts.DownloadWhichPart(All)
        ' Bytes 0 to 99 are being fetched, so the first free byte is 100. The part stops before
        ' 300, where the got part begins.
        Assert.Equal({100L, 299L}, {NextPart.Low, NextPart.High})
        ' Only what a source has is handed out.
        Dim Has As New ASet
        Has.SetRanges.Add(New SetRange(350, 499))
        NextPart = Parts.DownloadWhichPart(Has)
        ' The source has 350 to 499. Bytes 350 to 399 are already got, so only 400 to 499 is
        ' handed out.
        Assert.Equal({400L, 499L}, {NextPart.Low, NextPart.High})
        ' Bytes 400 to 499 is the only part still needed that this source has, so it counts as the
        ' last part.
        Assert.True(Parts.IsThisLastPart(New SetRange(400, 499), Has))

        ' A dropped connection gives its part back.
        Parts.RemoveGetting(New SetRange(0, 99))
        NextPart = Parts.DownloadWhichPart(All)
        ' Freed bytes 0 to 99 join the free 100 to 299 into one part, 0 to 299.
        Assert.Equal({0L, 299L}, {NextPart.Low, NextPart.High})

        Parts.AddGot(New SetRange(0, 299))
        ' Bytes 400 to 999 are still missing, so AllDone has not fired.
        Assert.Equal(0, DoneCount)
        Parts.AddGot(New SetRange(400, 999))
        Assert.True(Parts.IsAllDone)
        Assert.Equal(1, DoneCount)
        ' With everything got, there is no part left to hand out.
        Assert.Null(Parts.DownloadWhichPart(All))
        ' A part found invalid is needed again.
        Parts.RemoveGot(New SetRange(500, 599))
        Assert.False(Parts.IsAllDone)
        NextPart = Parts.DownloadWhichPart(All)
        ' Removing 500 to 599 from the got set makes exactly that range needed again.
        Assert.Equal({500L, 599L}, {NextPart.Low, NextPart.High})
    End Sub

    <Fact>
    Public Sub ValidPartsJoinAnswerRangesAndSurviveSaving()
        Dim Valid As New Library.ValidParts
        Assert.False(Valid.IsAnyAvailable)
        Assert.Equal("", Valid.GetX_Available_Ranges)
        Valid.AddToValidated(New SetRange(20, 34))
        Valid.AddToValidated(New SetRange(0, 9))
        ' The ranges go in out of order. 0-9 and 10-14 touch, so they merge into 0-14.
        Valid.AddToValidated(New SetRange(10, 14))
        Assert.Equal("bytes 0-14,20-34", Valid.GetX_Available_Ranges)
        ' The length is 15 bytes (0-14) plus 15 bytes (20-34), which is 30.
        Assert.Equal(30, Valid.Length)

        ' The part of a wanted range that is valid, from the first valid byte in it.
        Dim Inside As SetRange = Valid.GetValidatedIn(New SetRange(12, 30))
        ' Of 12 to 30, only 12 to 14 is returned. The run at 20 is not joined to it, because the
        ' result is one range.
        Assert.Equal({12L, 14L}, {Inside.Low, Inside.High})
        ' Bytes 15 to 19 hold no valid byte, so the result is Nothing.
        Assert.Null(Valid.GetValidatedIn(New SetRange(15, 19)))

        Dim Saved As New IO.MemoryStream
        Valid.Serialize(Saved)
        ' The stream is rewound before loading, so reading starts at the serialized data.
        Saved.Position = 0
        Dim Loaded As New Library.ValidParts(Saved)
        Assert.Equal("0-14,20-34", Ranges(Loaded.GetASet))
    End Sub

    <Fact>
    Public Sub AFileThatCannotBeMovedStaysOpenWhereItWas()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "dalbebex-move")
        ' A fresh folder each run stops an earlier b.bin or a.part from changing the result.
        If IO.Directory.Exists(Folder) Then IO.Directory.Delete(Folder, True)
        IO.Directory.CreateDirectory(Folder)
        Try
            ' The same handle is used before and after the failed move.
            Dim Base As New Library.BaseFileStream(IO.Path.Combine(Folder, "a.part"), True)
            Dim Handle As IO.Stream = Base.GetFileStream()
            Handle.Write({1, 2, 3}, 0, 3)
            IO.File.WriteAllText(IO.Path.Combine(Folder, "b.bin"), "taken")
            ' b.bin already exists, so the move throws. ThrowsAny also accepts subtypes of
            ' IOException.
            Assert.ThrowsAny(Of IO.IOException)(Sub() Base.Move(IO.Path.Combine(Folder, "b.bin")))
            Handle.Position = 0
            Dim Back(2) As Byte
            ' After the failed move the handle still reads the 3 bytes written earlier.
            Assert.Equal(3, Handle.Read(Back, 0, 3))
            Assert.Equal(New Byte() {1, 2, 3}, Back)
            Handle.Close()
        Finally
            IO.Directory.Delete(Folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub AReadTheBytesAlreadyReceivedFillEndsAtOnce()
        ' Port 0 lets the system pick a free port for the listener.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Try
            Using Client As New Net.Sockets.TcpClient
                Client.Connect(CType(Listener.LocalEndpoint, Net.IPEndPoint))
                ' The bytes 7, 8, 9 are handed in as already received. The peer never sends
                ' anything, so the read can only be filled from them.
                Dim Body As New DalbeBex.HTTP.HTTPStream(Client.Client, New Byte() {7, 8, 9})
                Dim Buffer(2) As Byte
                Dim Reading As IAsyncResult = Body.BeginRead(Buffer, 0, 3, Nothing, Nothing)
                ' The 5-second bound turns a read that would wait on the socket into a failure
                ' instead of a hang.
                Assert.True(Reading.AsyncWaitHandle.WaitOne(5000))
                Assert.Equal(3, Body.EndRead(Reading))
                Assert.Equal(New Byte() {7, 8, 9}, Buffer)
            End Using
        Finally
            Listener.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' A THEX message as the upload server writes it: the XML record, then the tree record whose
    ''' id is the XML's uri; both records must be there and agree.
    ''' </summary>
    Private Shared Function ThexMessage(ByVal TreeId As String, ByVal Tree() As Byte, ByVal WithTree As Boolean) As IO.MemoryStream
        ' The XML declares a 3072-byte file in 1024-byte segments and a depth of 2. Its uri is the
        ' id the good message gives the tree record.
        Dim Xml() As Byte = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?><!DOCTYPE hashtree SYSTEM ""http://open-content.net/spec/thex/thex.dtd""><hashtree><file size=""3072"" segmentsize=""1024""/><digest algorithm=""http://open-content.net/spec/digest/tiger"" outputsize=""24""/><serializedtree depth=""2"" type=""http://open-content.net/spec/thex/breadthfirst"" uri=""uuid:09233523-345b-4351-b623-5dsf35sgs5d6""/></hashtree>")
        Dim Message As New IO.MemoryStream
        Dim Writer As New Dime.DimeWriter(Message)
        ' With a tree, the XML record is not the last one. Without a tree, it ends the message.
        Dim Record As Dime.DimeRecord = If(WithTree, Writer.NewRecord(Nothing, "text/xml", Dime.TypeFormatEnum.MediaType, Xml.Length), Writer.LastRecord(Nothing, "text/xml", Dime.TypeFormatEnum.MediaType, Xml.Length))
        Record.BodyStream.Write(Xml, 0, Xml.Length)
        Record.Close()
        If WithTree Then
            ' The tree record's id is TreeId, so a different id makes the two records disagree.
            Record = Writer.LastRecord(TreeId, "http://open-content.net/spec/thex/breadthfirst", Dime.TypeFormatEnum.AbsoluteUri, Tree.Length)
            Record.BodyStream.Write(Tree, 0, Tree.Length)
            Record.Close()
        End If
        ' Closing the writer finishes the message in the stream that is returned.
        Writer.Close()
        Return Message
    End Function

    <Fact>
    Public Sub DimeCarriesTheThexTreeOnlyWhenBothRecordsAgree()
        ' The tree buffer is 72 bytes, three Tiger hashes of 24 bytes each.
        Dim Tree(24 * 3 - 1) As Byte
        For I As Integer = 0 To Tree.Length - 1
            Tree(I) = CByte(I)
        Next
        Dim Id As String = "uuid:09233523-345b-4351-b623-5dsf35sgs5d6"

        Dim Good As IO.MemoryStream = ThexMessage(Id, Tree, True)
        ' Records and their fields are padded to 4 bytes: 12 + 8 (type) + XML + 12 + id + type + tree.
        Assert.Equal(0L, Good.Length Mod 4)
        Dim Got As New List(Of Byte())
        Dim Thex As New THEX.THEX
        AddHandler Thex.GotValidTree, Sub(Result) Got.Add(Result.TheTTree)
        ' ParseDIME reads the stream that ThexMessage returns.
        Dim Parsed As THEX.THEX.THEXResultStruct = Thex.ParseDIME(Good)
        Assert.True(Parsed.IsValid)
        Assert.Equal(3072L, Parsed.Size)
        Assert.Equal(2, Parsed.TreeDepth)
        Assert.Equal(Tree, Parsed.TheTTree)
        ' The handler fired once, for the one valid message.
        Assert.Equal(1, Got.Count)

        ' The tree record's id does not match the XML's uri.
        Assert.False(Thex.ParseDIME(ThexMessage("uuid:other", Tree, True)).IsValid, "other id")
        ' The message ends after the XML record.
        Assert.False(Thex.ParseDIME(ThexMessage(Id, Tree, False)).IsValid, "no tree")
        ' Neither invalid message raised GotValidTree.
        Assert.Equal(1, Got.Count)
    End Sub

End Class
