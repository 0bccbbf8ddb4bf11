Imports DalbeBex
Imports DalbeBex.Library
Namespace LibraryJobs

''' <summary>
''' The rules the library jobs rest on: how a query is split into words, phrases and exclusions
''' and looked up, how a keyword is hashed into the query table, how a file is kept in
''' FileInfo.pg2 and its schema sent as XML, and the URN forms. Files and keywords go through the
''' running program's library, as the jobs' do.
''' </summary>
<Collection("Program")>
Public Class LibraryRuleTests
    Implements IClassFixture(Of RunningProgram)

    ''' <summary>
    ''' This folder is never added to the library; it is only the parent of the files these tests
    ''' build in memory.
    ''' </summary>
    Private ReadOnly Here As New Folder

    ''' <summary>
    ''' Taking the RunningProgram fixture makes the test framework start the program first, so the
    ''' library that the files and keywords go through is running.
    ''' </summary>
    Public Sub New(ByVal Running As RunningProgram)
        Here.Initialize(IO.Path.GetTempPath(), False)
    End Sub

    ''' <summary>
    ''' The file gets size 10 and the current time; the schema is replaced only when one is given,
    ''' otherwise whatever Initialize set stays.
    ''' </summary>
    Private Function NewFile(ByVal Name As String, Optional ByVal TheSchema As Schema.Schema = Nothing) As File
        Dim TheFile As New File
        TheFile.Initialize(Here, Name, 10, Now)
        If TheSchema IsNot Nothing Then TheFile.Schema = TheSchema
        Return TheFile
    End Function

    <Fact>
    Public Sub AQuerySplitsIntoPhrasesWordsAndExclusions()
        ' "ab" yields no token and the double space no empty one; the phrase comes out whole
        ' without its quotes, and "-crust" comes out as "crust" marked Exclusive.
        Dim Tokens() As SQL.Query.TokenStruct = New SQL.Query("""red apple"" pie  -crust ab").Tokens
        Assert.Equal({"red apple", "pie", "crust"}, Tokens.Select(Function(T) T.Token))
        Assert.Equal({True, False, False}, Tokens.Select(Function(T) T.IsCompound))
        Assert.Equal({False, False, True}, Tokens.Select(Function(T) T.Type = SQL.Query.TokenTypes.Exclusive))
    End Sub

    <Fact>
    Public Sub SearchFindsWordsPhrasesAndLeavesOutExclusions()
        ' The title words are not in the file name, so a hit on "crimson sky" can only come from
        ' the schema.
        Dim Song As New Schema.Audio
        Song.Add("title", "Crimson Sky")
        Dim Files() As File = {NewFile("red apple pie.txt"), NewFile("apple red.txt"), NewFile("green apple.dat"), NewFile("track 7.mp3", Song)}
        Dim Db As New SQL.SQL
        For Each TheFile As File In Files
            ' A fresh SQL instance indexes both the name and the schema of each file, so these
            ' searches see only these four files.
            Db.MyDB.AddFileName(TheFile)
            Db.MyDB.AddSchema(TheFile, TheFile.Schema)
        Next
        ' Names are sorted so the checks do not depend on hit order, and a Nothing result from
        ' Search becomes an empty array.
        Dim Found = Function(Query As String) As String()
                        Dim Hits() As File = Db.Search(Query, Nothing)
                        If Hits Is Nothing Then Return New String() {}
                        Return Hits.Select(Function(F) F.FileName).OrderBy(Function(N) N).ToArray()
                    End Function
        Try
            ' Matching ignores case: "APPLE" finds all three names that contain apple.
            Assert.Equal({"apple red.txt", "green apple.dat", "red apple pie.txt"}, Found("APPLE"))
            Assert.Equal({"apple red.txt", "red apple pie.txt"}, Found("apple -green"))
            ' A phrase needs its words next to each other and in order, so "apple red.txt" is not
            ' found even though it holds both words.
            Assert.Equal({"red apple pie.txt"}, Found("""red apple"""))
            Assert.Equal({"red apple pie.txt"}, Found("pie ""red apple"" -green"))
            Assert.Equal({"track 7.mp3"}, Found("""crimson sky"""))
            ' The reversed phrase finds nothing, even though both words are in the title.
            Assert.Empty(Found("""sky crimson"""))
            ' Excluding a word wins over including the same word, so nothing is left.
            Assert.Empty(Found("apple -apple"))
            ' A word with its extension, "pie.txt", matches the file whose name ends that way.
            Assert.Equal({"red apple pie.txt"}, Found("pie.txt"))
        Finally
            For Each TheFile As File In Files
                TheFile.Dispose()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub TheQueryTableHashesAsTheQueryRoutingSpecSays()
        ' Values of the query routing protocol's own examples, for tables of 2^bits slots.
        For Each Example As Object() In {New Object() {"eb", 13, 6791}, New Object() {"ebcklmenq", 13, 3527},
                                          New Object() {"n", 16, 65003}, New Object() {"ndflaleme", 16, 45559},
                                          New Object() {"3nja9", 10, 581}, New Object() {"3NJA9", 10, 581},
                                          New Object() {"2459345938032343", 10, 146}, New Object() {"zzzzzzzzzzz", 10, 944}}
            ' The constructor takes a bit count, so 13 gives a table of 8192 slots and 10 gives
            ' 1024; "3nja9" and "3NJA9" must land in the same slot.
            Dim Table As New ClassQHTBuilder(CInt(Example(1)))
            Table.Add(CStr(Example(0)))
            ' BitArray numbers the bits from the low bit of byte 0 upward, so the one set bit's
            ' index is the slot the keyword hashed to.
            Dim Bits As New BitArray(Table.GetQHT())
            Assert.Equal({CInt(Example(2))}, Enumerable.Range(0, Bits.Length).Where(Function(i) Bits(i)))
            Table.Remove(CStr(Example(0)))
            ' After one Add and one Remove of the same keyword, every byte is back to zero.
            Assert.True(Table.GetQHT().All(Function(B) B = 0))
        Next
    End Sub

    <Fact>
    Public Sub AFileComesBackFromItsRecordWithEverySchemaType()
        For Each TheSchema As Schema.Schema In New Schema.Schema() {New Schema.Application, New Schema.Audio, New Schema.Book, New Schema.Image,
                                                                   New Schema.None, New Schema.Rom, New Schema.Video, New Schema.WordProcessing}
            TheSchema.Add("title", "A Title")
            ' Putting SchemaType in the name gives each schema type its own file name.
            Dim Original As File = NewFile("kept " & TheSchema.SchemaType & ".bin", TheSchema)
            Original.Type = FileTypeEnum.Incomplete
            Original.DownloadID = 3
            ' These are the URNs of empty data (see the SHA1 and Tiger tree tests), set so that
            ' the hashes and BP are part of the record.
            Original.SHA1 = New URN("urn:sha1:3I42H3S6NNFQ2MSVX7XZKYAYSCX5QBYJ")
            Original.TTR = New URN("urn:tree:tiger/:LWPNACQDBZRYXW3VHJVCJ64QBZNGHOHHHZWCLNQ")
            Original.ValidParts.AddToValidated(New DataStructures.Sets.SetRange(0, 4))
            Original.AltSources.Update("http://127.0.0.1:6346/uri-res/N2R?urn:sha1:3I42H3S6NNFQ2MSVX7XZKYAYSCX5QBYJ", Date.UtcNow)
            Dim Record As New IO.MemoryStream
            Original.Serialize(Record)
            ' Original is disposed before the read-back, yet its FileName and BP are still used
            ' below for the comparison.
            Original.Dispose()

            Record.Position = 0
            Dim Back As New File
            Back.Deserialize(Here, Record)
            Try
                ' Deserialize must stop exactly at the end of one record, because records in
                ' FileInfo.pg2 follow one another.
                Assert.Equal(Record.Length, Record.Position)
                Assert.Equal(Original.FileName, Back.FileName)
                Assert.Equal(TheSchema.GetType, Back.Schema.GetType)
                Assert.Equal("A Title", Back.Schema.GetValue("title"))
                Assert.Equal(FileTypeEnum.Incomplete, Back.Type)
                Assert.Equal(3, Back.DownloadID)
                ' BP is compared as text, since the two objects come from different reads.
                Assert.Equal(Original.BP.ToString, Back.BP.ToString)
                Assert.Equal("bytes 0-4", Back.ValidParts.GetX_Available_Ranges)
                ' The alternate source given as a full URL must come back as host and port in the
                ' alt-location text.
                Assert.Contains("127.0.0.1:6346", Back.AltSources.GetAlt_Location)
            Finally
                Back.Dispose()
            End Try
        Next
    End Sub

    <Fact>
    Public Sub ASchemaReadsBackFromTheXmlItWrites()
        For Each TheSchema As Schema.Schema In New Schema.Schema() {New Schema.Application, New Schema.Audio, New Schema.Book, New Schema.Image,
                                                                   New Schema.Rom, New Schema.Video, New Schema.WordProcessing}
            ' The "&" must survive the round trip, which means ToXML escapes it and ParseXML
            ' undoes the escape.
            TheSchema.Add("artist", "Some & One")
            Dim Back As Schema.Schema = Schema.Schema.ParseXML(TheSchema.ToXML)
            Assert.Equal(TheSchema.GetType, Back.GetType)
            Assert.Equal("Some & One", Back.GetValue("artist"))
        Next
        ' The None schema writes no XML at all.
        Assert.Equal("", New Schema.None().ToXML)
        Assert.Equal("x", Schema.Schema.ParseXML("<audio title=""x"" />").GetValue("title"))
        ' The element name chooses the schema type, so an unknown name such as "audios" gives
        ' Nothing.
        Assert.Null(Schema.Schema.ParseXML("<audios title=""x"" />"))
        ' A document type definition, and so the entities it declares, is refused.
        Assert.Null(Schema.Schema.ParseXML("<!DOCTYPE audio [<!ENTITY t ""x"">]><audio title=""&t;"" />"))
    End Sub

    <Fact>
    Public Sub UrnFormsGiveTheirCanonicalTextAndBytes()
        Dim Sha1Empty() As Byte = Security.Cryptography.SHA1.Create().ComputeHash(New Byte() {})
        ' The upper-case prefix and mixed-case base32 are accepted and decode to the 20 bytes of
        ' SHA1 over empty data.
        Dim Sha1 As New URN("URN:SHA1:3i42h3s6nnfq2msvx7xzkyaysCX5QBYJ")
        Assert.Equal(URN.UrnFamilies.sha1, Sha1.URNFamily)
        Assert.Equal(Sha1Empty, Sha1.URNBytes)
        ' Going from bytes to text gives a lower-case prefix and upper-case base32.
        Assert.Equal("urn:sha1:3I42H3S6NNFQ2MSVX7XZKYAYSCX5QBYJ", New URN(Sha1Empty, URN.UrnFamilies.sha1).ToString)

        ' The "urn:ttr:" form is printed as "urn:tree:tiger/:", and its bytes are the 24 of a
        ' Tiger digest.
        Dim Ttr As New URN("urn:ttr:LWPNACQDBZRYXW3VHJVCJ64QBZNGHOHHHZWCLNQ")
        Assert.Equal("urn:tree:tiger/:LWPNACQDBZRYXW3VHJVCJ64QBZNGHOHHHZWCLNQ", Ttr.ToString)
        Assert.Equal(24, Ttr.URNBytes.Length)

        ' The bp form is printed as bitprint, and its bytes are SHA1 then Tiger, 20 plus 24 for 44
        ' in all.
        Dim Bp As New URN("urn:bp:3I42H3S6NNFQ2MSVX7XZKYAYSCX5QBYJ.LWPNACQDBZRYXW3VHJVCJ64QBZNGHOHHHZWCLNQ")
        Assert.Equal("urn:bitprint:3I42H3S6NNFQ2MSVX7XZKYAYSCX5QBYJ.LWPNACQDBZRYXW3VHJVCJ64QBZNGHOHHHZWCLNQ", Bp.ToString)
        Assert.Equal(Sha1Empty.Concat(Ttr.URNBytes), Bp.URNBytes)
        Assert.Equal(Bp.ToString, New URNbp(New URN("urn:sha1:3I42H3S6NNFQ2MSVX7XZKYAYSCX5QBYJ"), Ttr).ToString)
        ' Building from the 44 bytes, from the two parts, or from a URN must all give the same
        ' text and the same TTR part.
        Dim FromBytes As New URNbp(Bp.URNBytes)
        Assert.Equal(Bp.ToString, FromBytes.ToString)
        Assert.Equal(Ttr.ToString, FromBytes.TTR.ToString)
        Assert.Equal(Ttr.ToString, New URNbp(Bp).TTR.ToString)

        ' The ed2khash prefix is printed as ed2k, with the hash in upper-case hex, as the md5 form
        ' is too.
        Assert.Equal("urn:ed2k:31D6CFE0D16AE931B73C59D7E0C089C0", New URN("urn:ed2khash:31D6CFE0D16AE931B73C59D7E0C089C0").ToString)
        Assert.Equal("urn:md5:D41D8CD98F00B204E9800998ECF8427E", New URN(ConvertBase.FromBase16String("d41d8cd98f00b204e9800998ecf8427e"), URN.UrnFamilies.md5).ToString)
        ' An unknown family throws, and so do 20 bytes given to the ttr family, whose values are
        ' 24 bytes.
        Assert.Throws(Of InvalidUrnException)(Function() New URN("urn:crc32:1234"))
        Assert.Throws(Of InvalidUrnException)(Function() New URN(Sha1Empty, URN.UrnFamilies.ttr))
    End Sub

End Class
End Namespace
