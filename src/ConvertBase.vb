Option Explicit On
Option Strict On

''' <summary>
''' Text forms of URN digests and GUIDs. Base32 is the RFC 4648 alphabet, written upper case and
''' without padding, so a 20-byte SHA1 gives 32 characters. Base16 is written upper case, two
''' digits per byte.
''' </summary>
Public NotInheritable Class ConvertBase

    Private Const Base32Alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"
    Private Const Base16Alphabet As String = "0123456789ABCDEF"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each character carries 5 bits, taken high bit first. Bits left over at the end are zero
    ''' padding. For example, 20 bytes are 160 bits, exactly 32 characters.
    ''' </summary>
    Public Shared Function ToBase32String(ByVal TheBytes As Byte()) As String
        Dim TheSB As New System.Text.StringBuilder((TheBytes.Length * 8 + 4) \ 5)
        Dim Buffer As Integer
        Dim BitsInBuffer As Integer

        For i As Integer = 0 To TheBytes.Length - 1
            ' Only the low bits still waiting to be written are kept, so Buffer never holds more
            ' than 12 bits.
            Buffer = ((Buffer << 8) Or TheBytes(i)) And &HFFF
            BitsInBuffer += 8
            While BitsInBuffer >= 5
                BitsInBuffer -= 5
                TheSB.Append(Base32Alphabet.Chars((Buffer >> BitsInBuffer) And &H1F))
            End While
        Next

        If BitsInBuffer > 0 Then
            TheSB.Append(Base32Alphabet.Chars((Buffer << (5 - BitsInBuffer)) And &H1F))
        End If

        Return TheSB.ToString
    End Function

    ''' <summary>
    ''' Upper and lower case are both accepted, and trailing "=" padding is ignored. Bits that do
    ''' not fill a whole byte at the end are dropped. Any other character throws FormatException.
    ''' </summary>
    Public Shared Function FromBase32String(ByVal TheString As String) As Byte()
        Dim TheText As String = TheString.TrimEnd("="c).ToUpperInvariant
        Dim TheBytes((TheText.Length * 5) \ 8 - 1) As Byte
        Dim Buffer As Integer
        Dim BitsInBuffer As Integer
        Dim ByteIndex As Integer

        For i As Integer = 0 To TheText.Length - 1
            Dim Value As Integer = Base32Alphabet.IndexOf(TheText.Chars(i))
            If Value = -1 Then Throw New FormatException("Invalid base32 character '" & TheText.Chars(i) & "'.")

            Buffer = ((Buffer << 5) Or Value) And &HFFF
            BitsInBuffer += 5
            If BitsInBuffer >= 8 Then
                BitsInBuffer -= 8
                TheBytes(ByteIndex) = CByte((Buffer >> BitsInBuffer) And &HFF)
                ByteIndex += 1
            End If
        Next

        Return TheBytes
    End Function

    Public Shared Function ToBase16String(ByVal TheBytes As Byte()) As String
        Dim TheSB As New System.Text.StringBuilder(TheBytes.Length * 2)

        For i As Integer = 0 To TheBytes.Length - 1
            TheSB.Append(Base16Alphabet.Chars(TheBytes(i) >> 4))
            TheSB.Append(Base16Alphabet.Chars(TheBytes(i) And &HF))
        Next

        Return TheSB.ToString
    End Function

    ''' <summary>
    ''' Two digits per byte, either case. An odd length or a character that is not a hex digit
    ''' throws FormatException.
    ''' </summary>
    Public Shared Function FromBase16String(ByVal TheString As String) As Byte()
        If TheString.Length Mod 2 <> 0 Then Throw New FormatException("Base16 text must have an even length.")

        Dim TheText As String = TheString.ToUpperInvariant
        Dim TheBytes(TheText.Length \ 2 - 1) As Byte

        For i As Integer = 0 To TheBytes.Length - 1
            Dim High As Integer = Base16Alphabet.IndexOf(TheText.Chars(i * 2))
            Dim Low As Integer = Base16Alphabet.IndexOf(TheText.Chars(i * 2 + 1))
            If High = -1 Or Low = -1 Then Throw New FormatException("Invalid base16 text '" & TheString & "'.")

            TheBytes(i) = CByte(High * 16 + Low)
        Next

        Return TheBytes
    End Function

End Class
