Imports DalbeBex

''' <summary>
''' The program's own native helper, DalbeBex.DLL, through the classes that call it, and
''' ConvertBase.
''' </summary>
Public Class NativeTests

    ''' <summary>
    ''' The result is upper-case hex with no dashes, e.g. bytes 3A F0 give "3AF0".
    ''' </summary>
    Private Shared Function Hex(ByVal Bytes() As Byte) As String
        Return BitConverter.ToString(Bytes).Replace("-", "")
    End Function

    <Fact>
    Public Sub VersionIsOne()
        Assert.Equal(CByte(1), DLLVersion())
    End Sub

    <Fact>
    Public Sub DeflateRoundTrips()
        ' 5000 repeated "G"s and a "2" make 5001 bytes that must pack into fewer than 100.
        Dim Data() As Byte = Text.Encoding.ASCII.GetBytes(New String("G"c, 5000) & "2")
        Dim Packed() As Byte = DeflateWriter2.Encode(Data)
        Assert.True(Packed.Length < 100)
        ' 0x78 is the first byte of a zlib header, so Encode writes a zlib stream and not raw
        ' deflate.
        Assert.Equal(CByte(&H78), Packed(0))
        Assert.Equal(Data, New ClassDeflateReader2().DecodeData(Packed).ToArray())
        ' Three bytes that are not a valid stream must throw DeflateException rather than return
        ' data.
        Assert.Throws(Of DeflateException)(Function() New ClassDeflateReader2().DecodeData(New Byte() {1, 2, 3}))
    End Sub

    <Fact>
    Public Sub TigerMatchesTheOriginalTiger()
        Dim Result(23) As Byte
        ' tiger takes the data, its length and a 24-byte buffer for the digest, and the buffer is
        ' reused for the second input.
        Hash.Tiger.DLL.TigerTreeDLL.tiger(New Byte() {}, 0, Result)
        Assert.Equal("3293AC630C13F0245F92BBB1766E16167A4E58492DDE73F3", Hex(Result))
        Hash.Tiger.DLL.TigerTreeDLL.tiger(Text.Encoding.ASCII.GetBytes("abc"), 3, Result)
        Assert.Equal("2AAB1484E8C158F2BFB8C5FF41B57A525129131C957B5F93", Hex(Result))
    End Sub

    <Fact>
    Public Sub TigerTreeRootsAcrossOneLeaf()
        For Each Pair As String() In New String()() {
                New String() {"", "LWPNACQDBZRYXW3VHJVCJ64QBZNGHOHHHZWCLNQ"},
                New String() {New String("A"c, 1024), "L66Q4YVNAFWVS23X2HJIRA5ZJ7WXR3F26RSASFA"},
                New String() {New String("A"c, 1025), "PZMRYHGY6LTBEH63ZWAHDORHSYTLO4LEFUIKHWY"}}
            ' The inputs are empty, exactly one 1024-byte leaf and 1025 bytes, so the last root is
            ' the first to combine two leaves.
            Using Tree As New Hash.Tiger.Native
                Dim Data() As Byte = Text.Encoding.ASCII.GetBytes(Pair(0))
                Tree.UpdateHash(Data, Data.Length)
                Assert.Equal(Pair(1), ConvertBase.ToBase32String(Tree.GetHash()))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ConvertBaseGivesTheSha1UrnOfNothing()
        Dim Sha1() As Byte = Security.Cryptography.SHA1.Create().ComputeHash(New Byte() {})
        ' The base32 form of SHA1 over empty data is 32 characters, and both FromBase32String and
        ' FromBase16String must give back the same 20 bytes.
        Assert.Equal("3I42H3S6NNFQ2MSVX7XZKYAYSCX5QBYJ", ConvertBase.ToBase32String(Sha1))
        Assert.Equal(Sha1, ConvertBase.FromBase32String("3I42H3S6NNFQ2MSVX7XZKYAYSCX5QBYJ"))
        Assert.Equal(Sha1, ConvertBase.FromBase16String(Hex(Sha1)))
    End Sub

End Class
