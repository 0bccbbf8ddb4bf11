' Parses and holds a content URN in one of five hash families, given either as a prefixed string
' or as raw hash bytes. Strings go through the string SetUrn, which picks the family by prefix and
' keeps the digest text. Bytes go through the byte SetUrn, which checks the length for the family
' and encodes the digest with ConvertBase: ToBase32String for sha1, ttr and bitprint, and
' ToBase16String for md5 and ed2k. Both constructors throw InvalidUrnException when SetUrn fails.
' URNBytes decodes a string-built digest on demand through GetUrnBytes.
Imports System.Text.RegularExpressions

Public Class URN
    ''' <summary>
    ''' These are the raw byte lengths the byte SetUrn checks; BPSize is SHA1Size plus TTRSize, 20 +
    ''' 24 = 44, the order in which a bitprint's bytes are laid out.
    ''' </summary>
    Public Const SHA1Size As Int32 = 20
    Public Const TTRSize As Int32 = 24
    Public Const BPSize As Int32 = 44
    Public Const MD5Size As Int32 = 16
    Public Const ED2KSize As Int32 = 16

    Public Enum UrnFamilies
        sha1 = 1
        bitprint = 2
        ttr = 3
        md5 = 4
        ed2k = 5
    End Enum

    Private MyUrnFamily As UrnFamilies
    Private MyUrnFamilyString As String
    ''' <summary>
    ''' Stays Nothing for string-built URNs until URNBytes fills it.
    ''' </summary>
    Private MyUrnData() As Byte 'byte purest of representation
    Private MyUrnString As String 'urn:sha1:prgs4r... flattened urnstring
    Private MyUrnDigest As String 'prgs4r... base32-encoded urn data, strictly


    ''' <summary>
    ''' Sets no fields, so the family reads as zero, which is outside the enum, and the digest and
    ''' string read as Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal TheURN As String)
        If Not SetUrn(TheURN) Then
            Throw New InvalidUrnException
        End If
    End Sub

    Public Sub New(ByVal TheURN() As Byte, ByVal TheUrnFamily As UrnFamilies)
        If Not SetUrn(TheURN, TheUrnFamily) Then
            Throw New InvalidUrnException
        End If
    End Sub

    'sets the class variables based on incoming urn as a string
    Private Function SetUrn(ByVal TheURN As String) As Boolean
        Dim LCaseURN As String
        LCaseURN = TheURN.ToLower

        ' Prefixes match case-insensitively through LCaseURN, but the digest is cut from the
        ' original string, so its case is kept. The cut length is the prefix length, e.g. 9 for
        ' urn:sha1:. The digest text is not checked, so anything after a known prefix, even
        ' nothing, is accepted.
        If LCaseURN.StartsWith("urn:sha1:") Then
            MyUrnFamily = UrnFamilies.sha1
            MyUrnFamilyString = "sha1"
            MyUrnDigest = TheURN.Substring(9)
            MyUrnString = "urn:sha1:" & MyUrnDigest
            Return True
        ElseIf LCaseURN.StartsWith("urn:bitprint:") Then
            MyUrnFamily = UrnFamilies.bitprint
            MyUrnFamilyString = "bitprint"
            MyUrnDigest = TheURN.Substring(13)
            MyUrnString = "urn:bitprint:" & MyUrnDigest
            Return True
        ElseIf LCaseURN.StartsWith("urn:bp:") Then
            MyUrnFamily = UrnFamilies.bitprint
            MyUrnFamilyString = "bitprint"
            MyUrnDigest = TheURN.Substring(7)
            MyUrnString = "urn:bitprint:" & MyUrnDigest
            Return True
        ElseIf LCaseURN.StartsWith("urn:tree:tiger/:") Then
            MyUrnFamily = UrnFamilies.ttr
            MyUrnFamilyString = "tree:tiger/"
            MyUrnDigest = TheURN.Substring(16)
            MyUrnString = "urn:tree:tiger/:" & MyUrnDigest
            Return True
        ElseIf LCaseURN.StartsWith("urn:ttr:") Then
            MyUrnFamily = UrnFamilies.ttr
            MyUrnFamilyString = "tree:tiger/"
            MyUrnDigest = TheURN.Substring(8)
            MyUrnString = "urn:tree:tiger/:" & MyUrnDigest
            Return True
        ElseIf LCaseURN.StartsWith("urn:md5:") Then
            MyUrnFamily = UrnFamilies.md5
            MyUrnFamilyString = "md5"
            MyUrnDigest = TheURN.Substring(8)
            MyUrnString = "urn:md5:" & MyUrnDigest
            Return True
        ElseIf LCaseURN.StartsWith("urn:ed2k:") Then
            MyUrnFamily = UrnFamilies.ed2k
            MyUrnFamilyString = "ed2k"
            MyUrnDigest = TheURN.Substring(9)
            MyUrnString = "urn:ed2k:" & MyUrnDigest
            Return True
        ElseIf LCaseURN.StartsWith("urn:ed2khash:") Then
            MyUrnFamily = UrnFamilies.ed2k
            MyUrnFamilyString = "ed2k"
            MyUrnDigest = TheURN.Substring(13)
            MyUrnString = "urn:ed2k:" & MyUrnDigest
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns, uppercased, the text after the last colon that has two colon-separated parts before
    ''' it. For urn:tree:tiger/:ABC that is ABC, and a string with fewer than two colons gives an
    ''' empty string.
    ''' </summary>
    Private Function GetUrnDigest(ByVal TheURN As String) As String
        Dim UrnDigestMatch As Match
        Dim UrnDigestRegex As Regex
        UrnDigestRegex = New Regex(".+:.+:(.+)")
        UrnDigestMatch = UrnDigestRegex.Match(TheURN)
        Return UrnDigestMatch.Groups(1).Value.ToUpper
    End Function

    Private Function GetUrnBytes(ByVal TheURNDigest As String, ByVal TheURNFamily As UrnFamilies) As Byte()
        Select Case TheURNFamily
            Case UrnFamilies.sha1
                Return ConvertBase.FromBase32String(TheURNDigest)
            Case UrnFamilies.bitprint
                Dim SHA1Data() As Byte
                Dim TTRData() As Byte
                Dim TheUrnDataReturn() As Byte
                Dim SHA1Digest As String
                Dim TTRDigest As String
                Dim BPDigestMatch As Match
                Dim BPDigestRegEx As Regex

                ' The greedy groups split at the last dot. SHA1 bytes go first and TTR bytes after
                ' them, the same order the byte SetUrn and URNbp read back. Decoded lengths are
                ' not checked here.
                BPDigestRegEx = New Regex("(.+)\.(.+)")
                BPDigestMatch = BPDigestRegEx.Match(TheURNDigest)
                'cache of itermediate digests
                SHA1Digest = BPDigestMatch.Groups(1).Value
                TTRDigest = BPDigestMatch.Groups(2).Value

                SHA1Data = ConvertBase.FromBase32String(SHA1Digest)
                TTRData = ConvertBase.FromBase32String(TTRDigest)

                ReDim TheUrnDataReturn(SHA1Data.Length + TTRData.Length - 1)

                Array.Copy(SHA1Data, 0, TheUrnDataReturn, 0, SHA1Data.Length)
                Array.Copy(TTRData, 0, TheUrnDataReturn, SHA1Data.Length, TTRData.Length)

                Return TheUrnDataReturn
            Case UrnFamilies.ttr
                Return ConvertBase.FromBase32String(TheURNDigest)
            Case UrnFamilies.md5
                Return ConvertBase.FromBase16String(TheURNDigest)
            Case UrnFamilies.ed2k
                Return ConvertBase.FromBase16String(TheURNDigest)
            ' A family outside the enum, such as the zero left by the parameterless constructor,
            ' yields Nothing.
            Case Else
                Return Nothing
        End Select

    End Function

    Private Function SetUrn(ByVal TheURN() As Byte, ByVal TheUrnFamily As UrnFamilies) As Boolean
        Dim SHA1Data() As Byte
        Dim TTRData() As Byte

        ' Each case refuses a wrong length before touching any field, so a rejected array leaves
        ' the object unchanged. A family with no case falls out of the Select and returns the
        ' default False.
        Select Case TheUrnFamily
            Case UrnFamilies.bitprint
                If TheURN.Length <> BPSize Then Return False
                ReDim SHA1Data(SHA1Size - 1)
                ReDim TTRData(TTRSize - 1)
                Array.Copy(TheURN, 0, SHA1Data, 0, SHA1Size)
                Array.Copy(TheURN, SHA1Size, TTRData, 0, TTRSize)
                MyUrnDigest = ConvertBase.ToBase32String(SHA1Data) & "." & ConvertBase.ToBase32String(TTRData)
                MyUrnFamily = TheUrnFamily
                MyUrnFamilyString = "bitprint"
                MyUrnString = "urn:bitprint:" & MyUrnDigest
                ' Keeps the caller's array itself, not a copy, so later changes to that array show
                ' in URNBytes.
                MyUrnData = TheURN
                Return True
            Case UrnFamilies.sha1
                If TheURN.Length <> SHA1Size Then Return False

                MyUrnDigest = ConvertBase.ToBase32String(TheURN)
                MyUrnFamily = TheUrnFamily
                MyUrnFamilyString = "sha1"
                MyUrnString = "urn:sha1:" & MyUrnDigest
                MyUrnData = TheURN
                Return True
            Case UrnFamilies.ttr
                If TheURN.Length <> TTRSize Then Return False

                MyUrnDigest = ConvertBase.ToBase32String(TheURN)
                MyUrnFamily = TheUrnFamily
                MyUrnFamilyString = "tree:tiger/"
                MyUrnString = "urn:tree:tiger/:" & MyUrnDigest
                MyUrnData = TheURN
                Return True
            Case UrnFamilies.md5
                If TheURN.Length <> MD5Size Then Return False

                MyUrnDigest = ConvertBase.ToBase16String(TheURN)
                MyUrnFamily = TheUrnFamily
                MyUrnFamilyString = "md5"
                MyUrnString = "urn:md5:" & MyUrnDigest
                MyUrnData = TheURN
                Return True
            Case UrnFamilies.ed2k
                ' ed2k is checked against MD5Size, which has the same value of 16 as ED2KSize.
                If TheURN.Length <> MD5Size Then Return False

                MyUrnDigest = ConvertBase.ToBase16String(TheURN)
                MyUrnFamily = TheUrnFamily
                MyUrnFamilyString = "ed2k"
                MyUrnString = "urn:ed2k:" & MyUrnDigest
                MyUrnData = TheURN
                Return True
        End Select

    End Function

    Public Function URNFamily() As UrnFamilies
        Return MyUrnFamily
    End Function

    Public Function URNDigest() As String
        Return MyUrnDigest
    End Function

    Public Overrides Function ToString() As String
        Return MyUrnString
    End Function

    ''' <summary>
    ''' Decodes the digest on the first call and caches the result. For a bitprint built from a
    ''' string, the result is the SHA1 bytes followed by the TTR bytes.
    ''' </summary>
    Public Function URNBytes() As Byte()
        'some urns will be constructed without knowledge of their bytes
        If MyUrnData Is Nothing Then
            MyUrnData = GetUrnBytes(MyUrnDigest, MyUrnFamily)
        End If
        Return MyUrnData
    End Function
End Class

''' <summary>
''' Thrown by both URN constructors when SetUrn returns False.
''' </summary>
Public Class InvalidUrnException
    Inherits Exception
End Class
