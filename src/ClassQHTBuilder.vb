Public Class ClassQHTBuilder

    Private MyQHTBits As Integer
    Private QHT As BitArray

    'Main Functions
    Public Sub New(ByVal NumberOfBits As Integer)
        MyQHTBits = NumberOfBits
        QHT = New BitArray(2 ^ NumberOfBits)

        QHT.SetAll(False)
    End Sub

    Public Sub Add(ByVal TheKeyword As String)
        QHT.Set(HashWord(TheKeyword), True)
    End Sub

    Public Sub Remove(ByVal TheKeyword As String)
        ' Any other keyword that hashes to the same slot is cleared as well.
        QHT.Set(HashWord(TheKeyword), False)
    End Sub

    Public Function GetQHT() As Byte()
        ' A 2^20-bit table gives 131072 bytes, upper bound 131071.
        Dim TestQHT(QHT.Length / 8 - 1) As Byte
        QHT.CopyTo(TestQHT, 0)
        Return TestQHT
    End Function

    'Hash Functions
    Private Function HashWord(ByVal TheWord As String) As Long
        Dim i As Integer
        Dim Result As Long
        Dim XOR8Bits As Integer

        For i = 0 To Len(TheWord) - 1
            XOR8Bits = AscW(LCase(TheWord.Chars(i))) And &HFF

            ' Integer shift counts wrap modulo 32, so characters 1, 5, 9 and so on all land in
            ' the lowest byte.
            XOR8Bits = XOR8Bits << (i * 8) 'By shifing 0,  8, 16, 24, 32, .. bits for the first to 5th chars lets us use the effect of xoring words together of different lengths.

            Result = Result Xor XOR8Bits
        Next

        Result = Result And &HFFFFFFFF
        Return HashNumber(Result, MyQHTBits)
    End Function

    Private Function HashNumber(ByVal nNumber As Long, ByVal nBits As Integer) As Long
        Dim nLarge As Decimal
        Dim nProduct As Long

        'This code does the following:
        ' nProduct = (nNumber * &H4F1BBCDC) Mod (2 ^ 32)
        ' nProduct = ShiftR(nProduct, (32 - nBits))
        'However, this causes overflow errors that are nice to avoid, making this more confusing

        nLarge = CDec(nNumber) * &H4F1BBCDC

        If nLarge > 9223372036854775807 Then
            ' Twice Long.MaxValue plus 2 is 2^64, so this wraps the product into the signed
            ' 64-bit range.
            nProduct = CLng(nLarge - 9223372036854775807 - 9223372036854775807 - 2)
        Else
            nProduct = nLarge
        End If

        ' With nBits = 20 the shift is 44, giving a slot from 0 to 2^20 - 1.
        Return ShiftR(nProduct << 32, 32 + (32 - nBits))
        'We go nBits, then out the 32-nBits, so :
        ' Shift <<32 to chop the top bits off
        ' Shift >>32 + (32-bits) to chop off the the bottom 32-bits
        'This overall operation returns the top nBits of the 32-bit Hash.
    End Function

    'Helper Functions
    Private Function ShiftR(ByVal Val As Long, ByVal Amount As Integer) As Long
        'This fills in the left most empty bits with zeros when the number is shifted with a shift right operator.
        'VB.NET does this automtically, which creates odd results (removes the top bit or something, stupid).

        If Amount = 0 Then Return Val
        If Amount >= 64 Then Return 0

        Dim SignBit As Boolean

        If Val < 0 Then
            SignBit = True
            Val = Val And Long.MaxValue

        End If

        Val = Val >> Amount

        If SignBit Then
            ' This puts the cleared sign bit back at bit 63 - Amount; with Amount 44 that adds
            ' 2^19.
            Dim FillBit As Long = (2 ^ (64 - Amount - 1))
            Return Val + FillBit
        End If

        Return Val

    End Function

End Class
