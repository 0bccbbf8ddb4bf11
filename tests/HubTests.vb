Imports System.Net
Imports System.Net.Sockets
Imports DalbeBex

''' <summary>
''' The library seen from a hub: the query table the program publishes and the hits it gives back
''' to other nodes' searches, with a fake hub on loopback.
''' </summary>
<Collection("Program")>
Public Class HubTests

    Private Const HubPort As Integer = 46440
    Private Const UdpPort As Integer = 46441

    <Fact>
    Public Sub PublishesTheQueryTableThenANewFileAsAPatch()
        Dim Shared1 As String = NewFolder("walrus.txt", "w")
        Dim Shared2 As String = NewFolder("narwhal.txt", "n")
        Using Hub As New FakeHub(HubPort)
            Dim Form As FormMain = Program.Start()
            Try
                LibraryService.AddFolder(Shared1)
                Assert.True(Hub.Connected.WaitOne(30000))

                ' The reset, then the whole table as one patch of 10000-byte frames.
                Dim Reset As ClassPacket = Hub.NextPacket("QHT")
                Assert.Equal(New Byte() {0, 0, 0, &H10, 0, 1}, Reset.PayLoad)
                Dim Frames As List(Of Byte()) = Hub.NextPatch()
                Assert.Equal(14, Frames.Count)
                For i As Integer = 0 To 13
                    Assert.Equal(New Byte() {1, CByte(i + 1), 14, 0, 1}, Frames(i).Take(5).ToArray())
                Next
                Assert.Equal(FakeHub.TableBytes, Frames.Sum(Function(F) F.Length - 5))
                Assert.True(Learns(Hub, "walrus"))
                Assert.False(Hub.Holds("narwhal"))

                LibraryService.AddFolder(Shared2)
                Assert.True(Learns(Hub, "narwhal"))
                Assert.True(Hub.Holds("walrus") And Hub.Holds("narwhal.txt"))
            Finally
                Unshare(Shared1)
                Unshare(Shared2)
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AnswersSearchesWithHitsFromTheLibrary()
        Dim Files As New List(Of String) From {"red apple pie.txt", "pie", "apple red.txt", "red", "green apple.dat", "green"}
        For i As Integer = 1 To 12
            Files.AddRange({"quokka " & i.ToString("00") & ".txt", "q"})
        Next
        Dim Shared1 As String = NewFolder(Files.ToArray())
        Using Hub As New FakeHub(HubPort), Udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, UdpPort))
            Dim Form As FormMain = Program.Start()
            Dim Unhashed As Library.File = Nothing
            Try
                LibraryService.AddFolder(Shared1)
                Assert.True(Hashed(Shared1, 15))
                ' A download still without its hash, which matches "apple" too.
                Unhashed = LibraryService.GetTempFolder.CreateTempFile(1, "apple partial.txt", 100, Nothing, Nothing, Nothing)
                Assert.True(Hub.Connected.WaitOne(30000))

                ' By UDP to the query's address, at most SearchResponder.MaxHits (10) of the 12.
                Dim Query As ClassPacket = Q2("quokka")
                Dim ReplyTo As New ClassPacket("UDP")
                ReplyTo.AddPayloadIPEndPoint(New IPEndPoint(IPAddress.Loopback, UdpPort))
                Query.ChildPackets.Add(ReplyTo)
                Hub.Send(Query)
                Dim Hit As ClassPacket = ReceiveQH2(Udp)
                Assert.Equal(Query.GetPayloadGUID, New Guid(Hit.PayLoad.Skip(1).Take(16).ToArray()))
                Dim Hits As List(Of ClassPacket) = HitsOf(Hit)
                Assert.Equal(10, Hits.Count)
                For Each H As ClassPacket In Hits
                    Dim TheFile As Library.File = LibraryService.GetFolder(Shared1).GetFile(HitName(H))
                    Dim ByHash As ClassPacket = H.GetChildByName("URN")
                    Assert.Equal("bp", ByHash.GetPayloadString())
                    Assert.Equal(TheFile.BP.ToString, New URN(ByHash.GetPayloadBytes(44), URN.UrnFamilies.bitprint).ToString)
                    Assert.True(H.HasChild("URL"))
                    Assert.IsType(Of Library.Schema.WordProcessing)(Library.Schema.Schema.ParseXML(H.GetChildByName("MD").GetPayloadString()))
                Next

                ' Over the hub link: a quoted phrase, an exclusion (the unhashed download is left
                ' out, the rest still sent) and a urn:sha1, whose file of no known type has no MD.
                Assert.Equal({"red apple pie.txt"}, Ask(Hub, Q2("""red apple""")))
                Assert.Equal({"apple red.txt", "red apple pie.txt"}, Ask(Hub, Q2("apple -green")))
                Dim Green As Library.File = LibraryService.GetFolder(Shared1).GetFile("green apple.dat")
                Query = Q2(Nothing)
                Dim ByURN As New ClassPacket("URN")
                ByURN.AddPayloadString("sha1", True)
                ByURN.AddPayloadBytes(Green.SHA1.URNBytes)
                Query.ChildPackets.Add(ByURN)
                Hub.Send(Query)
                Hits = HitsOf(Hub.NextPacket("QH2"))
                Assert.Equal("green apple.dat", HitName(Hits.Single()))
                Dim DN As ClassPacket = Hits.Single().GetChildByName("DN")
                DN.ResetPayloadRead()
                Assert.Equal(5, DN.GetPayloadInteger())
                Assert.False(Hits.Single().HasChild("MD"))
            Finally
                If Unhashed IsNot Nothing Then Unhashed.Delete()
                Unshare(Shared1)
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    Private Shared Function Q2(ByVal DN As String) As ClassPacket
        Dim Query As New ClassPacket("Q2")
        Query.AddPayloadGUID(Guid.NewGuid)
        If DN IsNot Nothing Then
            Dim Text As New ClassPacket("DN")
            Text.AddPayloadString(DN)
            Query.ChildPackets.Add(Text)
        End If
        Return Query
    End Function

    Private Shared Function Ask(ByVal Hub As FakeHub, ByVal Query As ClassPacket) As String()
        Hub.Send(Query)
        Return HitsOf(Hub.NextPacket("QH2")).Select(AddressOf HitName).OrderBy(Function(N) N).ToArray()
    End Function

    Private Shared Function HitsOf(ByVal QH2 As ClassPacket) As List(Of ClassPacket)
        Return QH2.ChildPackets.Cast(Of ClassPacket).Where(Function(P) P.PacketHeader.TypeName = "H").ToList()
    End Function

    ''' <summary>
    ''' Whether the hub's table holds the word, reading the patches that come in meanwhile.
    ''' </summary>
    Private Shared Function Learns(ByVal Hub As FakeHub, ByVal Word As String) As Boolean
        Return WaitFor(Function() Hub.Holds(Word) OrElse (Hub.NextPatch(1) IsNot Nothing AndAlso Hub.Holds(Word)))
    End Function

    Private Shared Function HitName(ByVal Hit As ClassPacket) As String
        Dim DN As ClassPacket = Hit.GetChildByName("DN")
        DN.ResetPayloadRead()
        DN.GetPayloadInteger()
        Return DN.GetPayloadString()
    End Function

    ''' <summary>
    ''' One G2 packet from UDP datagrams: "GND", flags (1 = deflated), sequence, part, count.
    ''' </summary>
    Private Shared Function ReceiveQH2(ByVal Udp As UdpClient) As ClassPacket
        Udp.Client.ReceiveTimeout = 20000
        Dim Parts As New SortedDictionary(Of Integer, Byte())
        Dim Flags As Byte
        Do
            Dim From As IPEndPoint = Nothing
            Dim Datagram() As Byte = Udp.Receive(From)
            Flags = Datagram(3)
            Parts(Datagram(6)) = Datagram.Skip(8).ToArray()
            If Parts.Count = Datagram(7) Then Exit Do
        Loop
        Dim Bytes() As Byte = Parts.Values.SelectMany(Function(P) P).ToArray()
        If (Flags And 1) <> 0 Then Bytes = New ClassDeflateReader2().DecodeData(Bytes).ToArray()
        Dim Position As Integer
        Dim Parser As New ClassPacketParser
        Return Parser.ParsePacket(Bytes, Position, Bytes.Length, Parser.ParsePacketHeader(Bytes, Position, Bytes.Length, ""), Nothing, "")
    End Function

End Class
