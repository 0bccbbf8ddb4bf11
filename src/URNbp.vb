''' <summary>
''' Holds a bitprint URN and its SHA1 and TTR parts as separate URN objects. It can be built from
''' the two parts, from 44 raw bytes, or from a digest written as sha1digest.ttrdigest. The base
''' class keeps the combined form and the two fields keep the parts.
''' </summary>
Public Class URNbp
    Inherits URN

    Private MySHA1 As URN
    Private MyTTR As URN

    Public Sub New(ByVal TheSHA1URN As URN, ByVal TheTTRURN As URN)
        MyBase.New("urn:bitprint:" & TheSHA1URN.URNDigest & "." & TheTTRURN.URNDigest)
        MySHA1 = TheSHA1URN
        MyTTR = TheTTRURN
    End Sub

    ''' <summary>
    ''' The base constructor throws unless there are exactly 44 bytes, so the copies below always
    ''' find 20 SHA1 bytes followed by 24 TTR bytes.
    ''' </summary>
    Public Sub New(ByVal TheURNBytes() As Byte)
        MyBase.New(TheURNBytes, UrnFamilies.bitprint)
        Dim SHA1Data(19) As Byte
        Dim TTRData(23) As Byte
        Array.Copy(TheURNBytes, 0, SHA1Data, 0, 20)
        Array.Copy(TheURNBytes, 20, TTRData, 0, 24)
        MySHA1 = New URN(SHA1Data, URN.UrnFamilies.sha1)
        MyTTR = New URN(TTRData, URN.UrnFamilies.ttr)
    End Sub

    Public Sub New(ByVal TheURNDigest As String)
        MyBase.New("urn:bitprint:" & TheURNDigest)
        Dim AURNArray() As String

        ' The digest must contain a dot, since index 1 of the split is read without a check.
        AURNArray = Split(Me.URNDigest, ".")

        MySHA1 = New URN("urn:sha1:" & AURNArray(0))
        MyTTR = New URN("urn:ttr:" & AURNArray(1))
    End Sub

    Public Sub New(ByVal TheURN As URN)
        Me.New(TheURN.URNDigest)
    End Sub

    Public ReadOnly Property SHA1() As URN
        Get
            Return MySHA1
        End Get
    End Property

    Public ReadOnly Property TTR() As URN
        Get
            Return MyTTR
        End Get
    End Property
End Class
