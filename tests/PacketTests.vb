Imports DalbeBex.Tests.Use
Imports System.Net
Imports DalbeBex

''' <summary>
''' G2 packets as ClassPacket, ClassPacketMaker and ClassPacketParser frame and read them, and the
''' UDP transceiver's datagrams as ClassUDPPacket splits them.
''' </summary>
Public Class PacketTests

    ''' <summary>
    ''' Links the child both ways, setting its Parent and appending it to the parent's ChildPackets,
    ''' so children keep the order of the calls; SearchRuleTests builds its QH2 trees with it too.
    ''' </summary>
    Friend Shared Function Child(ByVal Parent As ClassPacket, ByVal Name As String) As ClassPacket
        Dim C As New ClassPacket(Name)
        C.Parent = Parent
        Parent.ChildPackets.Add(C)
        Return C
    End Function

    ''' <summary>
    ''' SetUpHeader runs on the root only after every child and payload is in place, so the bytes
    ''' EncodePacket writes cover the finished tree.
    ''' </summary>
    Private Shared Function Encode(ByVal P As ClassPacket) As Byte()
        P.SetUpHeader()
        Return New ClassPacketMaker().EncodePacket(P)
    End Function

    ''' <summary>
    ''' Nothing while the bytes up to Count do not hold the whole packet.
    ''' </summary>
    Private Shared Function Parse(ByVal Bytes() As Byte, Optional ByVal Count As Integer = -1) As ClassPacket
        Dim Parser As New ClassPacketParser
        Dim At As Integer = 0
        ' A Count below the packet's size lets the parser see only a prefix, as if the rest had
        ' not arrived yet; -1 means the whole array.
        Dim Limit As Integer = If(Count < 0, Bytes.Length, Count)
        Dim Header As ClassPacketHeader = Parser.ParsePacketHeader(Bytes, At, Limit, "")
        ' A limit too short for even the header ends here, before ParsePacket is tried.
        If Header Is Nothing Then Return Nothing
        Return Parser.ParsePacket(Bytes, At, Limit, Header, Nothing, "")
    End Function

    <Fact>
    Public Sub AnLNIIsFramedAsG2SaysAndReadsBack()
        Dim Node As Guid = Guid.NewGuid
        Dim LNI As New ClassPacket("LNI")
        Child(LNI, "NA").AddPayloadIPEndPoint(New IPEndPoint(IPAddress.Parse("127.0.0.1"), 6346))
        Child(LNI, "GU").AddPayloadGUID(Node)
        Child(LNI, "V").AddPayloadString("PGII", False)
        Dim LS As ClassPacket = Child(LNI, "LS")
        LS.AddPayloadInt(3)
        LS.AddPayloadInt(4096)
        Dim Bytes() As Byte = Encode(LNI)

        ' One length byte, a 3-letter name, compound: &H54; the length counts what follows the name.
        Assert.Equal(New Byte() {&H54, CByte(Bytes.Length - 5), 76, 78, 73}, Bytes.Take(5).ToArray())
        ' NA: &H48, 6, "NA", the address, the port little-endian.
        Assert.Equal(New Byte() {&H48, 6, 78, 65, 127, 0, 0, 1, &HCA, &H18}, Bytes.Skip(5).Take(10).ToArray())

        Dim Back As ClassPacket = Parse(Bytes)
        Assert.Equal("LNI", Back.PacketHeader.TypeName)
        Assert.Equal({"NA", "GU", "V", "LS"}, Back.ChildPackets.Cast(Of ClassPacket).Select(Function(C) C.PacketHeader.TypeName))
        Assert.Equal("127.0.0.1:6346", Back.GetChildByName("NA").GetPayloadIPEndPoint().ToString)
        Assert.Equal(Node, Back.GetChildByName("GU").GetPayloadGUID())
        Assert.Equal("PGII", Back.GetChildByName("V").GetPayloadString())
        Dim BackLS As ClassPacket = Back.GetChildByName("LS")
        ' Each GetPayloadInteger call moves on through the payload, so the two calls give 3 then
        ' 4096, in the order they were added.
        Assert.Equal({3, 4096}, {BackLS.GetPayloadInteger(), BackLS.GetPayloadInteger()})
    End Sub

    <Fact>
    Public Sub PayloadFieldsAreReadInTurnAndATimeIsTheOneGiven()
        Dim P As New ClassPacket("QA")
        Dim Node As Guid = Guid.NewGuid
        P.AddPayloadGUID(Node)
        P.AddPayloadBytes(New Byte() {10, 0, 0, 1})
        P.AddPayloadUnixUTCTime(New DateTime(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc))
        ' Each Get call takes the next field in the order it was added: the GUID, then the four
        ' bytes as a dotted address, then the time.
        Assert.Equal(Node, P.GetPayloadGUID())
        Assert.Equal("10.0.0.1", P.GetPayloadIP())
        ' 2020-01-01 00:00 UTC is 18262 days after 1970-01-01, and 18262 × 86400 = 1577836800
        ' seconds.
        Assert.Equal(1577836800, P.GetPayloadInteger())
    End Sub

    <Fact>
    Public Sub APacketIsReadOnlyWhenWhollyThereItsPayloadFollowsTheChildrenAndAChildCannotOutgrowIt()
        Dim QA As New ClassPacket("QA")
        Dim Search As Guid = Guid.NewGuid
        QA.AddPayloadGUID(Search)
        Child(QA, "D").AddPayloadIPEndPoint(New IPEndPoint(IPAddress.Parse("127.0.0.2"), 6346))
        Dim Bytes() As Byte = Encode(QA)

        ' One byte is too few for a header, so Parse returns Nothing before ParsePacket runs.
        Assert.Null(Parse(Bytes, 1))
        ' One byte short, the header reads but the packet is not whole, and ParsePacket gives
        ' Nothing as well.
        Assert.Null(Parse(Bytes, Bytes.Length - 1))
        Dim Back As ClassPacket = Parse(Bytes)
        ' The children end at a 0 byte; what follows is the packet's own payload.
        Assert.Equal(0, Bytes(Bytes.Length - 17))
        ' The 0 is 17 from the end because the payload after it is the 16-byte GUID; only D is a
        ' child, and the GUID is not read as one.
        Assert.Equal(1, Back.ChildPackets.Count)
        Assert.Equal("127.0.0.2:6346", CType(Back.ChildPackets(0), ClassPacket).GetPayloadIPEndPoint().ToString)
        Assert.Equal(Search, Back.GetPayloadGUID())

        ' PI of length 5 holding a UDP child that claims 10 bytes.
        Dim Bad() As Byte = {&H4C, 5, 80, 73, &H50, 10, 85, 68, 80}
        ' &H4C differs from &H54 only in the name-length bits, giving the 2-letter compound "PI";
        ' its 5 bytes hold a child header whose 10 overruns them, and parsing throws.
        Assert.Throws(Of ApplicationException)(Sub() Parse(Bad))
    End Sub

    <Fact>
    Public Sub ADatagramIsSplitIntoPartsDeflatedPastAHundredBytesAndAcknowledgedByPart()
        Dim Data(1199) As Byte
        Dim Random As New Random(3)
        ' A fixed seed gives the same 1200 bytes on every run.
        Random.NextBytes(Data)
        Dim Plain As New ClassUDPTransceiver.ClassUDPPacket
        Plain.MakeSendPacket(Data, New IPEndPoint(IPAddress.Loopback, 1), 500, 0, True, 258)
        ' 1200 bytes under a 500-byte limit need three parts, and the parts come out even at 400
        ' bytes each, so part 2 (numbering starts at 1) is bytes 400 to 799.
        Assert.Equal(3, Plain.Parts.Length)
        Dim Second() As Byte = Plain.GetPartBytes(2)
        ' "GND", acknowledge wanted, sequence 258 big-endian, part 2 of 3, then the part's bytes.
        Assert.Equal(New Byte() {71, 78, 68, 2, 1, 2, 2, 3}, Second.Take(8).ToArray())
        Assert.Equal(Data.Skip(400).Take(400).ToArray(), Second.Skip(8).ToArray())
        ' The count is one byte: past 255 parts' worth, the parts grow instead.
        Dim Huge As New ClassUDPTransceiver.ClassUDPPacket
        Huge.MakeSendPacket(New Byte(129999) {}, New IPEndPoint(IPAddress.Loopback, 1), 500, 0, False, 1)
        Assert.Equal(255, Huge.Parts.Length)
        ' 130000 bytes at 500 a part would need 260 parts, more than one byte counts; bytes 6 and
        ' 7 of the last part hold its number and the count, both 255.
        Assert.Equal(New Byte() {255, 255}, Huge.GetPartBytes(255).Skip(6).Take(2).ToArray())

        Dim Small As New ClassUDPTransceiver.ClassUDPPacket
        Small.MakeSendPacket(New Byte(99) {}, New IPEndPoint(IPAddress.Loopback, 1), 500, -1, False, 1)
        ' With -1 as the fourth argument the size decides: 100 bytes stay plain, while the 101
        ' bytes below are deflated.
        Assert.False(Small.Deflate)
        Dim Large As New ClassUDPTransceiver.ClassUDPPacket
        Large.MakeSendPacket(New Byte(100) {}, New IPEndPoint(IPAddress.Loopback, 1), 500, -1, False, 1)
        Assert.True(Large.Deflate)
        Assert.Equal(New Byte(100) {}, New ClassDeflateReader2().DecodeData(Large.GetPartBytes(1).Skip(8).ToArray()).ToArray())

        Dim Ack As New ClassUDPTransceiver.ClassUDPPacket
        Ack.MakeAcknowledgePacket(New IPEndPoint(IPAddress.Loopback, 1), 258, 2)
        ' An acknowledgement is the header alone: flags 0, the sequence 258 as 1, 2, the part
        ' number 2 and a count of 0.
        Assert.Equal(New Byte() {71, 78, 68, 0, 1, 2, 2, 0}, Ack.GetBytes())
    End Sub

End Class
