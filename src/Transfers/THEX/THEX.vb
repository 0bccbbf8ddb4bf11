' Handles tiger tree hash exchange (THEX) for both directions of a transfer. For downloads it
' builds the request path from a URN, reports through its flags whether a tree still needs
' fetching, and parses the reply. A reply is a two-record DIME message: an XML description
' followed by the binary breadth-first tree, linked by a matching URI. For uploads,
' ParseTHEXRequestURI reads the URN and depth from an incoming request. GenerateTHEX hashes the
' local file and packages the tree with MakeXML and MakeDIME into the same two-record layout that
' ParseDIME accepts.
Option Explicit On
Option Strict On

Imports dime = OpenNETCF.Web.Services2.Dime
Imports System.IO
Imports System.Text

Namespace Transfers.THEX

Public Class THEX

    ' DOWNLOADCONNECTION INTERFACE
    '****************************
    Public GotTHEX As Boolean
    ''' <summary>
    ''' Together with GotTHEX and RequestURI this decides ShouldGetTHEX, so a fetch is not started
    ''' twice while one is running.
    ''' </summary>
    Public GettingTHEX As Boolean
    ''' <summary>
    ''' Stays empty until SetTTRURN fills it; NeedsURN and ShouldGetTHEX both test for the empty
    ''' string.
    ''' </summary>
    Public RequestURI As String
    ''' <summary>
    ''' Used both as the depth asked for in outgoing requests and as the fallback when an incoming
    ''' request gives no depth or a depth of 0.
    ''' </summary>
    Private Const DefaultDepth As Integer = 9
    '****************************

    ' Uploads
    Public Event GotValidTree(ByVal TheResult As THEXResultStruct)
    '****************************
    '****************************

    ' Upload and Download
    Public Structure THEXResultStruct
        ''' <summary>
        ''' False on every failure path of ParseDIME and ParseXML; the other fields are only
        ''' meaningful when this is True.
        ''' </summary>
        Public IsValid As Boolean
        Public Size As Long
        Public TreeDepth As Integer
        ''' <summary>
        ''' Taken from the XML's uri attribute, and the binary record's Id must equal it before the
        ''' tree is accepted.
        ''' </summary>
        Public TheUri As String

        ''' <summary>
        ''' Raw breadth-first tree bytes from the second DIME record, filled only after all checks
        ''' pass.
        ''' </summary>
        Public TheTTree() As Byte
        ''' <summary>
        ''' Only IsValid is set, so Size, TreeDepth, TheUri and TheTTree keep their default values
        ''' in every failure result.
        ''' </summary>
        Public Sub New(ByVal IsValid As Boolean)
            Me.IsValid = IsValid
        End Sub
    End Structure
    '****************************

#Region "Download"
    ''' <summary>
    ''' The query carries the URN first, then the fixed DefaultDepth, then ed2k=0.
    ''' </summary>
    Public Sub SetTTRURN(ByVal TheUrn As URN)
        ' i.e. Making a URI with all membes set manually.
        ' i.e. Authority and Path are empty, Query has depth and actual URN
        ' /gnutella/thex/v1?urn:tree:tiger/:A4NFE3X4LOLIXB3SZ2VBMTR5AQIA3BAI&depth=0&ed2k=0
        RequestURI = "/gnutella/thex/v1?" & TheUrn.ToString & "&depth=" & DefaultDepth.ToString & "&ed2k=0"

    End Sub

    Public Function NeedsURN() As Boolean
        If RequestURI = "" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Example: GotTHEX False, GettingTHEX False and RequestURI set gives True; if any of the three
    ''' differs, the result is False.
    ''' </summary>
    Public Function ShouldGetTHEX() As Boolean
        If GotTHEX = False And GettingTHEX = False And RequestURI <> "" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Accepts only a two-record message: a whole, non-final text/xml record, then a whole, final
    ''' breadth-first record whose Id matches the XML's uri.
    ''' </summary>
    Public Function ParseDIME(ByVal Input As Stream) As THEXResultStruct
        ' Rewinds first, so the stream must be seekable and parsing starts at the beginning
        ' whatever its current position.
        Input.Seek(0, SeekOrigin.Begin)
        Dim Reader As New dime.DimeReader(Input)
        Dim Record As dime.DimeRecord
        Try
            ' Any read exception is treated as a corrupt reply rather than passed on.
            Record = Reader.ReadRecord
        Catch ex As Exception
            Return New THEXResultStruct(False) 'Corrupt
        End Try
        If Record Is Nothing Then Return New THEXResultStruct(False) ' Corrupt
        If Record.Chunked Then Return New THEXResultStruct(False)
        ' The first record must not end the message, because the tree record still has to follow
        ' it.
        If Record.EndOfMessage Then Return New THEXResultStruct(False)
        'THEX XML should have been sent with absolute URI as id
        If Record.TypeFormat <> dime.TypeFormatEnum.MediaType Then Return New THEXResultStruct(False)
        If Record.Type <> "text/xml" Then Return New THEXResultStruct(False)
        Dim XMLStream As Stream = Record.BodyStream
        Dim xmlResult As THEXResultStruct = ParseXML(XMLStream)
        ' An invalid XML result is returned as it is, and the second record is never read.
        If Not xmlResult.IsValid Then Return xmlResult
        XMLStream.Close()
        Record.Close()
        'the actual THEX binary data
        Try
            Record = Reader.ReadRecord
        Catch ex As Exception
            Return New THEXResultStruct(False)
        End Try
        If Record Is Nothing Then Return New THEXResultStruct(False)
        If Record.Chunked Then Return New THEXResultStruct(False)
        ' The tree record must end the message, so a third record is never accepted.
        If Not Record.EndOfMessage Then Return New THEXResultStruct(False)
        If Record.Id Is Nothing Then Return New THEXResultStruct(False)
        ' This ties the binary record to the XML description; MakeDIME writes the same "uuid:"
        ' value into both places.
        If Record.Id.AbsoluteUri <> xmlResult.TheUri Then Return New THEXResultStruct(False)
        If Record.TypeFormat <> dime.TypeFormatEnum.AbsoluteUri Then Return New THEXResultStruct(False)
        If Record.Type <> "http://open-content.net/spec/thex/breadthfirst" Then Return New THEXResultStruct(False)
        Dim TheBytes As New BinaryReader(Record.BodyStream)
        xmlResult.TheTTree = TheBytes.ReadBytes(Record.ContentLength)
        ' Listeners hear only about trees that passed every check, before the caller gets the same
        ' result.
        RaiseEvent GotValidTree(xmlResult)
        Return xmlResult
    End Function

    ''' <summary>
    ''' Walks forward through the XML looking for hashtree, file, digest and serializedtree in that
    ''' order. If one is missing, GetAttribute yields Nothing, the parse or comparison fails, and
    ''' the result is invalid.
    ''' </summary>
    Private Function ParseXML(ByVal Input As Stream) As THEXResultStruct
        Dim tr As New THEXResultStruct(True)
        Dim r As New StreamReader(Input)
        Dim t As String = r.ReadToEnd
        ' Removes the DOCTYPE line that MakeXML writes, so the reader never handles the DTD
        ' reference.
        t = System.Text.RegularExpressions.Regex.Replace(t, "<!DOCTYPE[^>]+>", "")
        Dim i As New StringReader(t)
        Dim XReader As System.Xml.XmlTextReader
        Try
            XReader = New System.Xml.XmlTextReader(i)
            XReader.WhitespaceHandling = Xml.WhitespaceHandling.None
            While XReader.Read
                If XReader.NodeType = Xml.XmlNodeType.Element And XReader.Name = "hashtree" Then Exit While
            End While
            While XReader.Read
                If XReader.NodeType = Xml.XmlNodeType.Element And XReader.Name = "file" Then Exit While
            End While
            tr.Size = Long.Parse(XReader.GetAttribute("size"))
            ' Only 1024-byte segments are accepted, the same value MakeXML writes; a missing
            ' attribute also fails this comparison.
            If XReader.GetAttribute("segmentsize") <> 1024.ToString Then tr.IsValid = False : Return tr
            While XReader.Read
                If XReader.NodeType = Xml.XmlNodeType.Element And XReader.Name = "digest" Then Exit While
            End While
            If XReader.GetAttribute("algorithm") <> "http://open-content.net/spec/digest/tiger" Then tr.IsValid = False : Return tr
            ' Tiger digests are 24 bytes; any other declared output size rejects the tree.
            If XReader.GetAttribute("outputsize") <> 24.ToString Then tr.IsValid = False : Return tr
            While XReader.Read
                If XReader.NodeType = Xml.XmlNodeType.Element And XReader.Name = "serializedtree" Then Exit While
            End While
            tr.TreeDepth = Integer.Parse(XReader.GetAttribute("depth"))
            If XReader.GetAttribute("type") <> "http://open-content.net/spec/thex/breadthfirst" Then tr.IsValid = False : Return tr
            ' Kept so ParseDIME can match it against the binary record's Id.
            tr.TheUri = XReader.GetAttribute("uri")
            Return tr
        Catch ex As Exception
            tr.IsValid = False
            Return tr
        End Try
    End Function

    Public Structure THEXURIStruct
        Public TheURN As URN
        Public Depth As Integer
    End Structure

    ''' <summary>
    ''' Returning Nothing from a structure function yields a default value, so on rejection callers
    ''' see TheURN as Nothing and Depth as 0. Example: "?urn:…&amp;depth=5&amp;ed2k=0" gives the URN
    ''' and Depth 5; ed2k=0 is skipped because its key is not depth.
    ''' </summary>
    Public Shared Function ParseTHEXRequestURI(ByVal TheURI As Uri) As THEXURIStruct
        Dim ts As String = TheURI.Query
        ' Query includes the leading "?", so a length of 1 or less means there are no parameters.
        If ts.Length <= 1 Then
            Return Nothing
        End If
        ts = ts.Remove(0, 1)
        Dim Params() As String
        Dim tr As New THEXURIStruct
        Params = ts.Split(CType("&", Char))
        If Params.Length = 0 Then
            Return Nothing
        End If
        For i As Integer = 0 To Params.Length - 1
            ' The length check requires something after the "urn:" prefix, which is matched
            ' case-insensitively.
            If Params(i).Length > 4 AndAlso Params(i).ToLower.StartsWith("urn:") Then
                Try
                    tr.TheURN = New URN(Params(i))
                Catch ex As InvalidUrnException
                    Return Nothing
                End Try
            Else
                Dim EndCase As String()
                EndCase = Params(i).Split(CType("=", Char))
                ' A parameter without "=" that is not a URN rejects the request; extra "=" parts
                ' beyond the second are ignored.
                If EndCase.Length >= 2 Then
                    If EndCase(0).ToLower = "depth" Then
                        tr.Depth = Integer.Parse(EndCase(1))
                    End If
                Else
                    Return Nothing
                End If
            End If
        Next

        ' A depth of 0, whether written explicitly or left out, falls back to DefaultDepth.
        If tr.Depth = 0 Then
            tr.Depth = DefaultDepth
        End If
        Return tr
    End Function
#End Region

    ' MEAT of the interface!!
    Public Shared Function GenerateTHEX(ByVal TheFile As DalbeBex.Library.File, ByVal TheDepth As Integer) As MemoryStream
        ' Starts as Nothing, so the block below always runs and the tree is rebuilt from the file
        ' on each call.
        Dim TTRTree As Hash.Tiger.Tree = Nothing

        ' If we don't want to create the tree, don't even waste cycles.
        If Boolean.Parse(_Module.SettingsService.ReadWrite("Transfers.Uploads.THEX", Nothing)) = False Then
            ' Returns Nothing when the Transfers.Uploads.THEX setting is off, so no file is opened
            ' or hashed.
            Return Nothing
        End If

        If TTRTree Is Nothing Then
            Dim fStream As Stream = TheFile.BaseFileStream.GetFileStream()
            Try
            TTRTree = New Hash.Tiger.Tree(fStream.Length, fStream)

            ' Set its root hash if we know it
            If Not (TheFile.TTR Is Nothing) Then TTRTree.SetRootHash(TheFile.TTR.URNBytes)

            ' Hash the file
            If Not (TTRTree.Hash) Then Return Nothing

            Finally
            ' Hashing has probably taken a long time.  Clean up our
            ' file handle.
            fStream.Close()
            End Try
            fStream = Nothing
        End If
        ' Asks the finished tree for its hashes down to the requested depth; Nothing here means
        ' there is nothing to send.
        Dim ValidTiger As IO.MemoryStream = TTRTree.GetValidHashes(TheDepth)
        TTRTree = Nothing

        If ValidTiger Is Nothing Then Return Nothing

        Return MakeDIME(ValidTiger, TheDepth, CType(TheFile.Size, Integer))
    End Function

    ''' <summary>
    ''' Record order and ids mirror what ParseDIME requires. The XML record comes first with no id,
    ''' and the tree record comes last with Id "uuid:&lt;guid&gt;", the same string MakeXML puts in
    ''' its uri attribute.
    ''' </summary>
    Private Shared Function MakeDIME(ByVal ValidTigerTree As MemoryStream, ByVal TheDepth As Integer, ByVal TheFileSize As Integer) As IO.MemoryStream
        Dim TheWriteStream As New IO.MemoryStream(15000)
        Dim TheWriter As New dime.DimeWriter(TheWriteStream)
        Dim TheRecord As dime.DimeRecord
        Dim TheBodyStream As IO.Stream
        Dim TheUUID As System.Guid = PocketGuid.NewGuid
        Dim TheXML As MemoryStream = MakeXML(TheDepth, TheFileSize, TheUUID)
        ' GetBuffer returns the whole backing array, which can be longer than the data, so
        ' TheLength is used as the real size.
        Dim TheBytes() As Byte = TheXML.GetBuffer
        Dim TheLength As Integer = CType(TheXML.Length, Integer)
        TheXML.Close()
        TheXML = Nothing
        ' The writer emits a three-byte UTF-8 byte order mark first; the record length and the
        ' write below both skip it.
        TheRecord = TheWriter.NewRecord(Nothing, "text/xml", dime.TypeFormatEnum.MediaType, TheLength - 3)
        TheBodyStream = TheRecord.BodyStream
        TheBodyStream.Write(TheBytes, 3, TheLength - 3)
        TheBodyStream.Close()
        TheBodyStream = Nothing
        TheRecord.Close()
        ' LastRecord marks the end of the message, which ParseDIME checks for on the tree record.
        TheRecord = TheWriter.LastRecord("uuid:" & TheUUID.ToString, "http://open-content.net/spec/thex/breadthfirst", dime.TypeFormatEnum.AbsoluteUri, CType(ValidTigerTree.Length, Integer))
        TheBodyStream = TheRecord.BodyStream
        TheBodyStream.Write(ValidTigerTree.GetBuffer, 0, CType(ValidTigerTree.Length, Integer))
        TheBodyStream.Close()
        TheBodyStream = Nothing
        TheRecord.Close()
        TheWriter.Close()
        ' Rewound so the caller can read the message from its start.
        TheWriteStream.Seek(0, SeekOrigin.Begin)
        Return TheWriteStream

    End Function

    ''' <summary>
    ''' Writes the elements in the same order ParseXML searches for them; the values for
    ''' segmentsize, algorithm, outputsize and type are the exact ones ParseXML requires.
    ''' </summary>
    Private Shared Function MakeXML(ByVal TheDepth As Integer, ByVal TheFileSize As Integer, ByVal TheUUID As System.Guid) As MemoryStream
        Dim TheWriteStream As New MemoryStream(500)
        Dim tw As New System.Xml.XmlTextWriter(TheWriteStream, System.Text.Encoding.UTF8)
        tw.WriteStartDocument()
        tw.WriteRaw("<!DOCTYPE hashtree SYSTEM ""http://open-content.net/spec/thex/thex.dtd"">")
        tw.WriteStartElement("hashtree")
        tw.WriteStartElement("file")
        tw.WriteAttributeString("size", TheFileSize.ToString)
        tw.WriteAttributeString("segmentsize", 1024.ToString)
        tw.WriteEndElement()
        tw.WriteStartElement("digest")
        tw.WriteAttributeString("algorithm", "http://open-content.net/spec/digest/tiger")
        tw.WriteAttributeString("outputsize", 24.ToString)
        tw.WriteEndElement()
        tw.WriteStartElement("serializedtree")
        tw.WriteAttributeString("depth", TheDepth.ToString)
        tw.WriteAttributeString("type", "http://open-content.net/spec/thex/breadthfirst")
        tw.WriteAttributeString("uri", "uuid:" & TheUUID.ToString)
        tw.WriteEndElement()
        ' hashtree
        tw.WriteEndElement()
        tw.Flush()
        ' Rewound because MakeDIME reads the buffer by length, and any other reader expects
        ' position 0.
        TheWriteStream.Seek(0, SeekOrigin.Begin)
        Return TheWriteStream
    End Function

End Class
End Namespace
