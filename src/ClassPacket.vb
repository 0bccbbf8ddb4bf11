Imports System.Text


''' <summary>
''' Turns a byte buffer into a tree of ClassPacket objects. ParsePacketHeader reads one header and
''' moves the read position past it. ParsePacket then reads that header's body, recursing through
''' both methods for compound packets. ParsePacketHeader returns Nothing when too few bytes remain,
''' and ParsePacket returns Nothing when the whole body is not yet buffered.
''' </summary>
Public Class ClassPacketParser

    ''' <summary>
    ''' On either underflow this returns Nothing with ReadPosition unchanged, so the caller can call
    ''' again once more bytes have been written up to WritePosition.
    ''' </summary>
    Public Function ParsePacketHeader(ByRef Bytes() As Byte, ByRef ReadPosition As Integer, ByRef WritePosition As Integer, ByRef TheFromIP As String) As ClassPacketHeader

        Dim TheHeader As New ClassPacketHeader
        If WritePosition - ReadPosition > 0 Then
            'Controlbyte!
            'EndOfPacketByte is used to create remote receive blank event for faciliating some things..
            If Bytes(ReadPosition) = 0 Then
                ' A zero control byte is a one-byte end marker with no length or name;
                ' EncodeHeader never writes zero for a real header.
                TheHeader.ControlByte.isEndPacketStream = True
                ReadPosition += 1
                Return TheHeader
            End If

            ' Control byte layout, high bit to low: 2 bits count of length bytes, 3 bits name
            ' length minus one, compound flag, big-endian flag; bit 0 is ignored. For 0x48 (01 001
            ' 0 0 0), Len_Len is 1 and Name_Len is 1, so one length byte and a 2-character name
            ' follow.
            TheHeader.ControlByte.Len_Len = CByte((Bytes(ReadPosition) And 192) >> 6)
            TheHeader.ControlByte.Name_Len = CByte((Bytes(ReadPosition) And 56) >> 3)
            TheHeader.ControlByte.cf_CompoundFlag = CBool(CByte((Bytes(ReadPosition) And 4) >> 2))
            TheHeader.ControlByte.be_BigEndian = CBool(CByte((Bytes(ReadPosition) And 2) >> 1))
        Else
            'Buffer Underflow
            Return Nothing
        End If

        ' Requires the whole header, 1 + Len_Len + (Name_Len + 1) bytes, to be buffered; comparing
        ' with one less using > is the same test. For 0x48 that is 4 bytes.
        If WritePosition - ReadPosition > TheHeader.ControlByte.Len_Len + TheHeader.ControlByte.Name_Len + 1 Then
            'L bytes
            TheHeader.Length = DecodeToInt(Bytes, ReadPosition + 1, TheHeader.ControlByte.Len_Len, TheHeader.ControlByte.be_BigEndian)
            'N Bytes
            TheHeader.TypeName = DecodeToString(Bytes, ReadPosition + 1 + TheHeader.ControlByte.Len_Len, TheHeader.ControlByte.Name_Len + 1, TheHeader.ControlByte.be_BigEndian)
        Else
            'Buffer underflow
            Return Nothing
        End If
        ' Skips control byte, length bytes and name bytes, leaving ReadPosition at the body for
        ' ParsePacket.
        ReadPosition += 1 + TheHeader.ControlByte.Len_Len + TheHeader.ControlByte.Name_Len + 1

        Return TheHeader
    End Function

    ''' <summary>
    ''' Consumes exactly PacketHeader.Length body bytes. A compound body is a run of child packets,
    ''' optionally closed by an end marker, and any bytes left after the children become the
    ''' payload. A bad child throws ApplicationException instead of returning Nothing, with
    ''' ReadPosition left partway through the body.
    ''' </summary>
    Public Function ParsePacket(ByRef Bytes() As Byte, ByRef ReadPosition As Integer, ByRef WritePosition As Integer, ByRef PacketHeader As ClassPacketHeader, ByRef ParentPacket As ClassPacket, ByRef TheFromIP As String) As ClassPacket

        Dim ThePacket As ClassPacket = Nothing

        ' The whole body must already be buffered; the header bytes were consumed by the earlier
        ' ParsePacketHeader call.
        If WritePosition - ReadPosition < PacketHeader.Length Then
            'Need more data
            Return Nothing
        End If

        'Compatibility hack with version 1.
        If PacketHeader.Length = 10 And Not ParentPacket Is Nothing Then
            ' Clearing the compound flag makes the whole 10-byte body of such a child its payload
            ' instead of being read as children.
            If PacketHeader.TypeName = "CH" And ParentPacket.PacketHeader.TypeName = "KHL" Then
                'CH packets were treated as compound with length of 10, in rev 1
                PacketHeader.ControlByte.cf_CompoundFlag = False
            End If
        End If

        If ThePacket Is Nothing Then
            ThePacket = New ClassPacket
            ThePacket.ChildPackets = New ArrayList(1)
            ' The header object is shared, not copied, so the flag change above shows through
            ' ThePacket.PacketHeader.
            ThePacket.PacketHeader = PacketHeader
        End If
        ' Parent is set before children are parsed, so each child can reach its ancestors, as the
        ' CH check does.
        ThePacket.Parent = ParentPacket

        Dim DbgC1 As Int64 = 0, DbgC6 As Int64 = 0
        Call QueryPerformanceCounter(DbgC6)
        Call QueryPerformanceCounter(DbgC1)

        'Children
        Dim BodyIndex As Integer = 0
        ' Only a compound packet with nonzero Length holds children; a header with the compound
        ' bit but Length 0, which EncodeHeader writes for an otherwise all-zero control byte, gets
        ' neither children nor payload.
        If PacketHeader.Length > 0 AndAlso PacketHeader.ControlByte.cf_CompoundFlag Then
            'Recurse
            Do
                ' Each child header starts right after the previous child's body, because the
                ' recursive ParsePacket leaves ReadPosition there.
                Dim ChildPacketHeader As ClassPacketHeader = ParsePacketHeader(Bytes, ReadPosition, WritePosition, TheFromIP)

                If ChildPacketHeader Is Nothing Then
                    ' The body is already known to be buffered, so an unreadable child header
                    ' means malformed data and throws rather than waiting for more bytes.
                    Throw New ApplicationException("Error parsing packet header")
                ElseIf ChildPacketHeader.ControlByte.isEndPacketStream Then
                    ' The marker's single byte counts toward the body; whatever follows it up to
                    ' Length is the payload.
                    BodyIndex += 1
                    Exit Do
                End If

                Dim ChildSize As Integer = 1 + ChildPacketHeader.ControlByte.Len_Len + ChildPacketHeader.ControlByte.Name_Len + 1
                ' The child's header plus body must fit in what remains of the parent body. With
                ' parent Length 20, BodyIndex 0 and a 4-byte child header, the child Length may be
                ' at most 16.
                If ChildPacketHeader.Length < 0 OrElse ChildPacketHeader.Length > PacketHeader.Length - BodyIndex - ChildSize Then
                    Throw New ApplicationException("Error parsing packet body")
                End If

                Dim ChildPacket As ClassPacket = ParsePacket(Bytes, ReadPosition, WritePosition, ChildPacketHeader, ThePacket, TheFromIP)
                If ChildPacket Is Nothing Then
                    Throw New ApplicationException("Error parsing packet body")
                Else
                    ThePacket.ChildPackets.Add(ChildPacket)
                End If
                ' Advances by the child's full encoded size, matching what ParsePacketHeader and
                ' the recursive call took from ReadPosition.
                BodyIndex += 1 + ChildPacketHeader.ControlByte.Len_Len + ChildPacketHeader.ControlByte.Name_Len + 1 + ChildPacketHeader.Length
            Loop While BodyIndex < PacketHeader.Length
        End If

        Call QueryPerformanceCounter(DbgC6)
        Call QueryPerformanceCounter(DbgC1)

        'Raw Data
        If BodyIndex < PacketHeader.Length Then
            ' Leftover body bytes are the payload. With Length 20, one child using 10 bytes and an
            ' end marker, BodyIndex is 11 and the payload is 9 bytes. A non-compound packet keeps
            ' its whole body here, and when children fill the body PayLoad stays Nothing.
            ThePacket.PayLoad = New Byte(0 To PacketHeader.Length - BodyIndex - 1) {}
            Array.Copy(Bytes, ReadPosition, ThePacket.PayLoad, 0, PacketHeader.Length - BodyIndex)
            ReadPosition += (PacketHeader.Length - BodyIndex)
        End If

        Call QueryPerformanceCounter(DbgC6)

        Return ThePacket
    End Function

    ''' <summary>
    ''' Reads Length bytes as an unsigned base-256 number; in big-endian order the last byte is
    ''' least significant. Bytes 01 02 give 258 big-endian and 513 little-endian, and Length 0 gives
    ''' 0. Len_Len is at most 3, so the result fits in Integer.
    ''' </summary>
    Private Function DecodeToInt(ByRef Bytes() As Byte, ByVal StartIndex As Integer, ByVal Length As Integer, ByVal BigEndian As Boolean) As Integer

        Dim RetVal As Integer

        If BigEndian Then
            'Big Endian 
            Dim Pow As Integer = 0
            Dim i As Integer, Val As Integer
            For i = StartIndex + Length - 1 To StartIndex Step -1
                Val = CInt(Math.Pow(CType(256, Double), Pow))
                RetVal += Bytes(i) * Val
                Pow += 1
            Next i
        Else
            Dim Pow As Integer = 0
            Dim i As Integer, Val As Integer
            For i = StartIndex To StartIndex + Length - 1
                Val = CInt(Math.Pow(CType(256, Double), Pow))
                RetVal += Bytes(i) * Val
                Pow += 1
            Next i
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Builds the name one character per byte with Chr. Big-endian order reverses the characters,
    ''' so the bytes of "CH" read as "HC". Length is Name_Len + 1, so the result has at least one
    ''' character.
    ''' </summary>
    Private Function DecodeToString(ByRef Bytes() As Byte, ByVal StartIndex As Integer, ByVal Length As Integer, ByVal BigEndian As Boolean) As String

        Dim RetVal As String = Nothing
        Dim i As Integer

        If BigEndian Then
            For i = StartIndex + Length - 1 To StartIndex Step -1
                RetVal &= Chr(Bytes(i))
            Next i
        Else
            For i = StartIndex To StartIndex + Length - 1
                RetVal &= Chr(Bytes(i))
            Next i
        End If

        Return RetVal
    End Function

End Class


''' <summary>
''' Serialises a ClassPacket tree in the layout ClassPacketParser reads. The header fields must
''' already describe the children and payload, as ClassPacket.SetUpHeader computes them.
''' </summary>
Public Class ClassPacketMaker

    ''' <summary>
    ''' An end-marker packet encodes to a single zero byte; any other packet is written as header,
    ''' then children recursively, then payload.
    ''' </summary>
    Public Function EncodePacket(ByVal MyPacket As ClassPacket) As Byte()

        'We can do some optimization here,in the helper methods.  Also, it might be worth copying the arrays rather than using the "add" system.
        If MyPacket.PacketHeader.ControlByte.isEndPacketStream Then
            Dim EndBytes(0) As Byte
            EndBytes(0) = 0
            Return EndBytes
        End If
        Dim AddCursor As Integer
        ' Sized to the exact encoded size: a header of 2 + Len_Len + Name_Len bytes plus Length.
        ' AddBytes grows the array if more is written.
        Dim RetVal As Byte() = New Byte(0 To MyPacket.PacketHeader.ControlByte.Len_Len + MyPacket.PacketHeader.ControlByte.Name_Len + 1 + MyPacket.PacketHeader.Length) {}
        AddBytes(EncodeHeader(MyPacket.PacketHeader), RetVal, AddCursor)

        If MyPacket.PacketHeader.Length > 0 Then

            ' Marks where the body starts, so the bytes written by children can be measured
            ' afterwards.
            Dim StartLen As Integer = AddCursor
            If MyPacket.PacketHeader.ControlByte.cf_CompoundFlag Then
                Dim i As Integer
                'Iterate through child packets, creating them recursively
                For i = 0 To MyPacket.ChildPackets.Count - 1
                    'Compound child packet
                    Dim ChildPacketMaker As New ClassPacketMaker
                    ' Each child comes back fully encoded, header included, so it is simply
                    ' appended.
                    AddBytes(ChildPacketMaker.EncodePacket(CType(MyPacket.ChildPackets(i), ClassPacket)), RetVal, AddCursor)
                Next i
            End If

            Dim LenChildren As Integer = AddCursor - StartLen
            ' Mirrors the parser, which treats body bytes after the children as payload.
            If LenChildren < MyPacket.PacketHeader.Length Then
                'Put the payload...
                AddBytes(MyPacket.PayLoad, RetVal, AddCursor)
            End If
        End If
        ' Trims the unused tail left by the initial sizing or by AddBytes's growth slack, so the
        ' result is exactly the bytes written; a buffer filled exactly is left alone.
        If AddCursor <= UBound(RetVal) Then
            ReDim Preserve RetVal(0 To AddCursor - 1)
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' ByRef on the target is needed because ReDim Preserve allocates a new array that the caller
    ''' must receive.
    ''' </summary>
    Private Sub AddBytes(ByVal BytesToAdd() As Byte, ByRef BytesToAddTo() As Byte, ByRef InsertCursor As Integer)

        ' Free slots are UBound - InsertCursor + 1. With UBound 9, cursor 6 and 4 bytes, 4 > 3, so
        ' the array grows to UBound 110, leaving 101 spare slots after the copy.
        If BytesToAdd.Length > UBound(BytesToAddTo) - InsertCursor Then
            'Need to realloc more space
            ReDim Preserve BytesToAddTo(0 To InsertCursor + BytesToAdd.Length + 100)
        End If
        Array.Copy(BytesToAdd, 0, BytesToAddTo, InsertCursor, BytesToAdd.Length)
        InsertCursor += BytesToAdd.Length

    End Sub

    ''' <summary>
    ''' Produces the control byte, Len_Len length bytes and Name_Len + 1 name bytes, the layout
    ''' ParsePacketHeader reads.
    ''' </summary>
    Private Function EncodeHeader(ByVal Header As ClassPacketHeader) As Byte()

        Dim RetVal(0 To Header.ControlByte.Len_Len + Header.ControlByte.Name_Len + 1) As Byte
        'Fix the control byte
        Dim ControlByte As Byte = CByte(Header.ControlByte.Len_Len << 6) Or CByte(Header.ControlByte.Name_Len << 3) Or CByte(Convert.ToByte(Header.ControlByte.cf_CompoundFlag) << 2) Or CByte(Convert.ToByte(Header.ControlByte.be_BigEndian) << 1)
        ' A control byte with every field zero, meaning a one-character name and empty body, would
        ' read back as an end marker. The compound bit is set instead, and the parser skips
        ' children because Length is 0.
        If ControlByte = 0 Then
            ControlByte = CByte(Convert.ToByte(True) << 2)
        End If
        'now do the length
        Dim Len As Byte()
        Len = Nothing
        If Header.ControlByte.Len_Len > 0 Then
            ' All four bytes of Length in host order; only the first Len_Len are copied below.
            Len = BitConverter.GetBytes(Header.Length)
            ' True when host byte order differs from the header's. On a little-endian host wanting
            ' big-endian, reversing the first two bytes of 258 turns 02 01 into 01 02. With the
            ' flag clear on a little-endian host, the low-order bytes are taken unchanged.
            If System.BitConverter.IsLittleEndian = Header.ControlByte.be_BigEndian Then
                If System.BitConverter.IsLittleEndian Then
                    Array.Reverse(Len, 0, Header.ControlByte.Len_Len)
                Else
                    Array.Reverse(Len, 0, Len.Length)
                End If
            End If
        End If
        'now the NameString is easy
        Dim NameString() As Byte = System.Text.Encoding.ASCII.GetBytes(Header.TypeName)
        ' ASCII encoding turns non-ASCII characters into '?'. The name is reversed under the same
        ' condition as the length bytes.
        If System.BitConverter.IsLittleEndian = Header.ControlByte.be_BigEndian Then
            Array.Reverse(NameString, 0, NameString.Length)
        End If

        'Now put it all together
        RetVal(0) = ControlByte
        If Not Len Is Nothing Then Array.Copy(Len, 0, RetVal, 1, Header.ControlByte.Len_Len)
        ' Copies exactly Name_Len + 1 bytes; a shorter TypeName makes Array.Copy throw, and extra
        ' characters are dropped.
        Array.Copy(NameString, 0, RetVal, Header.ControlByte.Len_Len + 1, Header.ControlByte.Name_Len + 1)
        Return RetVal

    End Function

End Class

''' <summary>
''' Length counts only the body, meaning children and payload, not the header bytes.
''' </summary>
Public Class ClassPacketHeader

    ''' <summary>
    ''' Len_Len (0 to 3) counts length bytes, and Name_Len (0 to 7) is the name length minus one.
    ''' isEndPacketStream has no bit of its own and stands for a zero control byte.
    ''' </summary>
    Structure ControlByteStruct
        Dim Len_Len As Byte
        Dim Name_Len As Byte
        Dim cf_CompoundFlag As Boolean
        Dim be_BigEndian As Boolean
        Dim isEndPacketStream As Boolean
    End Structure

    ''' <summary>
    ''' This is a field rather than a property, so assignments such as
    ''' PacketHeader.ControlByte.cf_CompoundFlag = False change this header in place; Visual Basic
    ''' would reject them through a property.
    ''' </summary>
    Public ControlByte As ControlByteStruct
    Public Length As Integer
    Public TypeName As String

End Class

''' <summary>
''' Add methods append to PayLoad by reallocating it. Get methods read from PayLoadIdx and advance
''' it, so values must be read back in the order they were added. The numeric readers and writers
''' check be_BigEndian at call time.
''' </summary>
Public Class ClassPacket

    'Use to store the 1601->1970 ticks (100nsecs) so we can dynamically compute 
    'the UTC->Local conversion for each call rather than risk times being off if
    'somebody changes the clock while the app is running
    Private Const Ticks1970 As Int64 = 621355968000000000

    Public PacketHeader As ClassPacketHeader
    Public Parent As ClassPacket
    Public ChildPackets As ArrayList
    Public PayLoad() As Byte
    ''' <summary>
    ''' Read cursor shared by every Get method; only reads and ResetPayloadRead move it.
    ''' </summary>
    Private PayLoadIdx As Integer

    ''' <summary>
    ''' Computes the header bottom-up so that EncodePacket can size and write the packet; children
    ''' are set up before their sizes are summed.
    ''' </summary>
    Public Overridable Sub SetUpHeader()
        'Only used when creating packets manually.
        If PacketHeader.ControlByte.isEndPacketStream Then
            Exit Sub
        End If
        ' With both children and payload, an end-marker child is appended so the parser stops
        ' reading children there and takes the rest as payload.
        If ChildPackets.Count > 0 And Not PayLoad Is Nothing Then
            Dim Temp As New ClassPacket
            Temp.PacketHeader.ControlByte.isEndPacketStream = True
            ChildPackets.Add(Temp)
        End If

        'Determine cf_CpmpundFlag and Length...
        PacketHeader.Length = 0

        Dim TempPacket As ClassPacket
        For Each TempPacket In ChildPackets
            TempPacket.SetUpHeader()
            If TempPacket.PacketHeader.ControlByte.isEndPacketStream Then
                PacketHeader.Length += 1
            Else
                ' A child's encoded size is its header, 1 + Len_Len + (Name_Len + 1), plus its
                ' Length. A "CH" child with a 3-byte payload gives 1 + 1 + 2 + 3 = 7, so a parent
                ' holding it and a 4-byte payload gets Length 7 + 1 (marker) + 4 = 12.
                PacketHeader.Length += 1 + TempPacket.PacketHeader.ControlByte.Len_Len + (TempPacket.PacketHeader.ControlByte.Name_Len + 1) + TempPacket.PacketHeader.Length
            End If
        Next
        If Not PayLoad Is Nothing Then
            PacketHeader.Length += PayLoad.Length
        End If

        'Set Len_Len
        Dim len As Integer
        ' Storing the name length minus one lets names of 1 to 8 characters fit the 3-bit field;
        ' an empty TypeName gives -1, outside Byte range.
        PacketHeader.ControlByte.Name_Len = CByte(PacketHeader.TypeName.Length - 1)
        If PacketHeader.Length = 0 Then
            PacketHeader.ControlByte.Len_Len = 0
        Else
            len = PacketHeader.Length
            ' Len_Len is the fewest bytes that hold Length: 200 needs 1, 300 needs 2 and 70000
            ' needs 3. Two bits allow at most 3 length bytes.
            If len <= 255 Then
                PacketHeader.ControlByte.Len_Len = CByte(1)
            ElseIf len <= 65535 Then
                PacketHeader.ControlByte.Len_Len = CByte(2)
            ElseIf len <= 16777215 Then
                PacketHeader.ControlByte.Len_Len = CByte(3)
            Else
                Throw New Exception("Packet too large to send")
            End If
        End If

        'Set Compound Flag
        If ChildPackets.Count > 0 Then
            ' This flag is only ever set here, never cleared.
            PacketHeader.ControlByte.cf_CompoundFlag = True
        End If

        'Always go Little Endian for payload
        PacketHeader.ControlByte.be_BigEndian = False

    End Sub

    Public Sub AddPayloadByte(ByVal TheByte As Byte)

        Dim TempPayload() As Byte = {TheByte}
        Dim UBPayLoad As Int32
        If PayLoad Is Nothing Then
            UBPayLoad = -1
        Else
            UBPayLoad = UBound(PayLoad)
        End If
        ' Every Add method follows this pattern: extend by n and copy into the last n slots. With
        ' a 3-byte payload (UBound 2) and a 4-byte value, the new UBound is 6 and the copy starts
        ' at 6 - 4 + 1 = 3.
        ReDim Preserve PayLoad(0 To UBPayLoad + TempPayload.Length)
        Array.Copy(TempPayload, 0, PayLoad, UBound(PayLoad) - TempPayload.Length + 1, TempPayload.Length)

    End Sub

    ''' <summary>
    ''' The bytes are appended as given, with no byte-order change.
    ''' </summary>
    Public Sub AddPayloadBytes(ByVal TheBytes() As Byte)

        Dim TempPayload() As Byte = TheBytes
        Dim UBPayLoad As Int32
        If PayLoad Is Nothing Then
            UBPayLoad = -1
        Else
            UBPayLoad = UBound(PayLoad)
        End If
        ReDim Preserve PayLoad(0 To UBPayLoad + TempPayload.Length)
        Array.Copy(TempPayload, 0, PayLoad, UBound(PayLoad) - TempPayload.Length + 1, TempPayload.Length)

    End Sub

    Public Sub AddPayloadInt(ByVal TheInt As Integer)

        ' GetBytes yields host order, so the bytes are reversed only when the host differs from
        ' be_BigEndian.
        Dim TempPayload() As Byte = BitConverter.GetBytes(TheInt)
        If PacketHeader.ControlByte.be_BigEndian = System.BitConverter.IsLittleEndian Then
            Array.Reverse(TempPayload, 0, TempPayload.Length)
        End If
        Dim UBPayLoad As Int32
        If PayLoad Is Nothing Then
            UBPayLoad = -1
        Else
            UBPayLoad = UBound(PayLoad)
        End If
        ReDim Preserve PayLoad(0 To UBPayLoad + TempPayload.Length)
        Array.Copy(TempPayload, 0, PayLoad, UBound(PayLoad) - TempPayload.Length + 1, TempPayload.Length)

    End Sub

    ''' <summary>
    ''' The argument type picks the width: Int16 writes 2 bytes, Integer 4 and Int64 8.
    ''' </summary>
    Public Sub AddPayloadInt(ByVal TheInt As Int16)

        Dim TempPayload() As Byte = BitConverter.GetBytes(TheInt)
        If PacketHeader.ControlByte.be_BigEndian = System.BitConverter.IsLittleEndian Then
            Array.Reverse(TempPayload, 0, TempPayload.Length)
        End If
        Dim UBPayLoad As Int32
        If PayLoad Is Nothing Then
            UBPayLoad = -1
        Else
            UBPayLoad = UBound(PayLoad)
        End If
        ReDim Preserve PayLoad(0 To UBPayLoad + TempPayload.Length)
        Array.Copy(TempPayload, 0, PayLoad, UBound(PayLoad) - TempPayload.Length + 1, TempPayload.Length)

    End Sub

    Public Sub AddPayloadInt(ByVal TheInt As Int64)

        Dim TempPayload() As Byte = BitConverter.GetBytes(TheInt)
        If PacketHeader.ControlByte.be_BigEndian = System.BitConverter.IsLittleEndian Then
            Array.Reverse(TempPayload, 0, TempPayload.Length)
        End If
        Dim UBPayLoad As Int32
        If PayLoad Is Nothing Then
            UBPayLoad = -1
        Else
            UBPayLoad = UBound(PayLoad)
        End If
        ReDim Preserve PayLoad(0 To UBPayLoad + TempPayload.Length)
        Array.Copy(TempPayload, 0, PayLoad, UBound(PayLoad) - TempPayload.Length + 1, TempPayload.Length)

    End Sub

    ''' <summary>
    ''' Rewinds reading to the start; writes never move the cursor.
    ''' </summary>
    Public Sub ResetPayloadRead()
        PayLoadIdx = 0
    End Sub

    ''' <summary>
    ''' GetPayloadString can leave the cursor one past the end, which still counts as the end here.
    ''' </summary>
    Public Function EOP() As Boolean
        If (PayLoad Is Nothing) OrElse PayLoadIdx >= PayLoad.Length Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Array.Copy throws at the end of the payload, and the cursor moves only after a successful
    ''' copy.
    ''' </summary>
    Public Function GetPayloadByte() As Byte

        Dim TempPayload(0) As Byte
        Array.Copy(PayLoad, PayLoadIdx, TempPayload, 0, 1)
        PayLoadIdx += 1
        Return TempPayload(0)

    End Function

    ''' <summary>
    ''' Unlike the numeric readers, reversal depends only on the flag and not on host order. Count 0
    ''' returns an empty array.
    ''' </summary>
    Public Function GetPayloadBytes(ByVal Count As Integer) As Byte()

        Dim TempPayload(0 To Count - 1) As Byte
        Array.Copy(PayLoad, PayLoadIdx, TempPayload, 0, Count)
        PayLoadIdx += Count

        If PacketHeader.ControlByte.be_BigEndian Then
            Array.Reverse(TempPayload, 0, TempPayload.Length)
        End If

        Return TempPayload

    End Function

    ''' <summary>
    ''' With the flag clear on a little-endian host, bytes 34 12 give 4660.
    ''' </summary>
    Public Function GetPayloadInt16() As Int16

        Dim TempPayload(1) As Byte
        Array.Copy(PayLoad, PayLoadIdx, TempPayload, 0, 2)
        PayLoadIdx += 2
        If System.BitConverter.IsLittleEndian = PacketHeader.ControlByte.be_BigEndian Then
            Array.Reverse(TempPayload, 0, TempPayload.Length)
        End If
        Return BitConverter.ToInt16(TempPayload, 0)

    End Function

    Public Function GetPayloadInteger() As Integer

        Dim TempPayload(3) As Byte
        Array.Copy(PayLoad, PayLoadIdx, TempPayload, 0, 4)
        PayLoadIdx += 4
        If System.BitConverter.IsLittleEndian = PacketHeader.ControlByte.be_BigEndian Then
            Array.Reverse(TempPayload, 0, TempPayload.Length)
        End If
        Return BitConverter.ToInt32(TempPayload, 0)

    End Function

    Public Function GetPayloadInt32() As Integer
        Return GetPayloadInteger()
    End Function

    Public Function GetPayloadInt64() As Int64

        Dim TempPayload(7) As Byte
        Array.Copy(PayLoad, PayLoadIdx, TempPayload, 0, 8)
        PayLoadIdx += 8
        If System.BitConverter.IsLittleEndian = PacketHeader.ControlByte.be_BigEndian Then
            Array.Reverse(TempPayload, 0, TempPayload.Length)
        End If
        Return BitConverter.ToInt64(TempPayload, 0)

    End Function

    <CLSCompliant(False)> _
    Public Function GetPayloadUInt16() As UInt16

        Dim TempPayload(1) As Byte
        Array.Copy(PayLoad, PayLoadIdx, TempPayload, 0, 2)
        PayLoadIdx += 2
        If System.BitConverter.IsLittleEndian = PacketHeader.ControlByte.be_BigEndian Then
            Array.Reverse(TempPayload, 0, TempPayload.Length)
        End If
        Return BitConverter.ToUInt16(TempPayload, 0)

    End Function

    <CLSCompliant(False)> _
    Public Function GetPayloadUInt32() As UInt32

        Dim TempPayload(3) As Byte
        Array.Copy(PayLoad, PayLoadIdx, TempPayload, 0, 4)
        PayLoadIdx += 4
        If System.BitConverter.IsLittleEndian = PacketHeader.ControlByte.be_BigEndian Then
            Array.Reverse(TempPayload, 0, TempPayload.Length)
        End If
        Return BitConverter.ToUInt32(TempPayload, 0)

    End Function

    <CLSCompliant(False)> _
    Public Function GetPayloadUInt64() As UInt64

        Dim TempPayload(7) As Byte
        Array.Copy(PayLoad, PayLoadIdx, TempPayload, 0, 8)
        PayLoadIdx += 8
        If System.BitConverter.IsLittleEndian = PacketHeader.ControlByte.be_BigEndian Then
            Array.Reverse(TempPayload, 0, TempPayload.Length)
        End If
        Return BitConverter.ToUInt64(TempPayload, 0)

    End Function

    ''' <summary>
    ''' Appends 6 bytes: four IPv4 octets, then a 2-byte port in the header's byte order.
    ''' </summary>
    Public Sub AddPayloadIPEndPoint(ByVal TheIP As System.Net.IPEndPoint)

        'IP endpoints always contain IPV4 addresses, which are 32-bits (4 bytes).
        'IP endpoints always contain ports, which are always 16-bits (2 bytes)
        Dim TempPayoad As Byte()
        Dim UBPayLoad As Int32
        If PayLoad Is Nothing Then
            UBPayLoad = -1
        Else
            UBPayLoad = UBound(PayLoad)
        End If
        ReDim Preserve PayLoad(0 To UBPayLoad + 6)

        'For the IP component first
        Dim TempSockAddr As Net.SocketAddress
        TempSockAddr = TheIP.Serialize
        ' Serialize lays an IPv4 endpoint out as sockaddr_in (2 family bytes, 2 port bytes, then 4
        ' address bytes in network order), and the address bytes are taken from there.
        TempPayoad = New Byte() {TempSockAddr.Item(4), TempSockAddr.Item(5), TempSockAddr.Item(6), TempSockAddr.Item(7)}

        'For the Port
        Dim PortBytes As Byte()
        ' Only the first two bytes of the port are kept. On a little-endian host these are the
        ' low-order bytes, so 8080 (0x1F90) gives 90 1F, reversed to 1F 90 for a big-endian
        ' header.
        PortBytes = BitConverter.GetBytes(CInt(TheIP.Port))
        ReDim Preserve PortBytes(0 To 1)
        If System.BitConverter.IsLittleEndian = PacketHeader.ControlByte.be_BigEndian Then
            Array.Reverse(PortBytes, 0, 2)
        End If

        'Copy the buffer into the Payload
        Array.Copy(TempPayoad, 0, PayLoad, UBound(PayLoad) - 6 + 1, 4)
        Array.Copy(PortBytes, 0, PayLoad, UBound(PayLoad) - 2 + 1, 2)

    End Sub

    ''' <summary>
    ''' Reads the layout AddPayloadIPEndPoint writes; with fewer than 6 unread bytes it returns
    ''' Nothing without moving the cursor.
    ''' </summary>
    Public Function GetPayloadIPEndPoint() As System.Net.IPEndPoint

        'IP endpoints always contain IPV4 addresses, which are 32-bits (4 bytes).
        'IP endpoints always contain ports, which are always 16-bits (2 bytes)
        If PayLoad.Length - PayLoadIdx < 6 Then
            Return Nothing
        End If

        'Address first
        Dim TempPayload(0 To 5) As Byte
        Array.Copy(PayLoad, PayLoadIdx, TempPayload, 0, 6)
        PayLoadIdx += 6
        Dim IPString As String = TempPayload(0).ToString + "." + TempPayload(1).ToString + "." + TempPayload(2).ToString + "." + TempPayload(3).ToString

        Dim PortBytes As Byte()
        ' Padding to four bytes lets ToInt32 read the port; on a little-endian host with the flag
        ' clear, 90 1F 00 00 gives 8080.
        PortBytes = New Byte() {TempPayload(4), TempPayload(5), 0, 0}
        If System.BitConverter.IsLittleEndian = PacketHeader.ControlByte.be_BigEndian Then
            Array.Reverse(PortBytes, 0, 2)
        End If
        Dim Port As Int32
        Port = BitConverter.ToInt32(PortBytes, 0)

        Return New System.Net.IPEndPoint(System.Net.IPAddress.Parse(IPString), Port)

    End Function

    ''' <summary>
    ''' Reads only the 4 address octets and has no length check, so Array.Copy throws if fewer than
    ''' four remain.
    ''' </summary>
    Public Function GetPayloadIP() As String

        'IP endpoints always contain IPV4 addresses, which are 32-bits (4 bytes).
        Dim TempPayload(0 To 3) As Byte
        Array.Copy(PayLoad, PayLoadIdx, TempPayload, 0, 4)
        PayLoadIdx += 4
        Dim RetVal As String = TempPayload(0).ToString + "." + TempPayload(1).ToString + "." + TempPayload(2).ToString + "." + TempPayload(3).ToString
        Return RetVal

    End Function

    ''' <summary>
    ''' Guid.ToByteArray has its own fixed layout, so no byte-order flag is applied here or in
    ''' GetPayloadGUID, and the pair round-trips.
    ''' </summary>
    Public Sub AddPayloadGUID(ByVal TheGUID As System.Guid)

        'Wow, we get a GUID to work with for free...
        Dim UBPayLoad As Int32
        If PayLoad Is Nothing Then
            UBPayLoad = -1
        Else
            UBPayLoad = UBound(PayLoad)
        End If
        ReDim Preserve PayLoad(0 To UBPayLoad + 16)
        Array.Copy(TheGUID.ToByteArray, 0, PayLoad, UBound(PayLoad) - 16 + 1, 16)

    End Sub

    Public Function GetPayloadGUID() As System.Guid

        'Wow, we get a GUID to work with for free...
        Dim TempPayload(0 To 15) As Byte
        Array.Copy(PayLoad, PayLoadIdx, TempPayload, 0, 16)
        PayLoadIdx += 16
        Dim RetVal As New System.Guid(TempPayload)
        Return RetVal

    End Function

    ''' <summary>
    ''' No length prefix is written, so a reader finds the end only through a zero terminator or the
    ''' end of the payload.
    ''' </summary>
    Public Sub AddPayloadString(ByVal TheString As String, Optional ByVal AddTerminator As Boolean = False)

        'Use UTF8 Encoding for simplicity on both sides
        Dim TheEncoding As New UTF8Encoding
        Dim TheEncoder As Encoder = TheEncoding.GetEncoder

        Dim UBPayLoad As Int32
        If PayLoad Is Nothing Then
            UBPayLoad = -1
        Else
            UBPayLoad = UBound(PayLoad)
        End If

        'Assuming a string of buffer (stream) length 0 will just return '0' for the bytecount
        Dim BufferLen As Integer
        ' An empty string counts 0 bytes and leaves PayLoad non-Nothing, even when it started as
        ' Nothing.
        BufferLen = TheEncoder.GetByteCount(TheString.ToCharArray, 0, TheString.Length, True)
        ReDim Preserve PayLoad(0 To UBPayLoad + BufferLen)
        TheEncoder.GetBytes(TheString.ToCharArray, 0, TheString.Length, PayLoad, UBound(PayLoad) - BufferLen + 1, True)
        If AddTerminator Then
            AddPayloadStringTerminator()
        End If

    End Sub

    ''' <summary>
    ''' ReDim Preserve fills the new element with 0, which serves as the terminator. UBound throws
    ''' when PayLoad is Nothing, so something must have been added first.
    ''' </summary>
    Public Sub AddPayloadStringTerminator()

        ReDim Preserve PayLoad(0 To UBound(PayLoad) + 1)

    End Sub

    ''' <summary>
    ''' With payload 41 42 00 43 and the cursor at 0, this returns "AB" and leaves the cursor at 3.
    ''' A terminator right at the cursor yields an empty string, and nothing left yields Nothing.
    ''' </summary>
    Public Function GetPayloadString() As String

        'Find the index of the terminator
        If PayLoad.Length - PayLoadIdx < 1 Then
            Return Nothing
        End If

        Dim TermIdx As Integer
        Dim i As Integer
        ' Any zero byte in the content, such as a NUL character in a string, ends the read early.
        For i = PayLoadIdx To UBound(PayLoad)
            If PayLoad(i) = CType(0, Byte) Then
                TermIdx = i
                Exit For
            End If
        Next
        'Did it find a terminating 0 byte?
        If i > UBound(PayLoad) Then
            'No...
            TermIdx = PayLoad.Length
        End If

        'Get the string length
        Dim StringLen As Integer
        ' With no terminator found, TermIdx is the payload length, so the cursor ends one past the
        ' end.
        StringLen = TermIdx - PayLoadIdx

        Dim TempPayload(0 To StringLen - 1) As Byte
        Array.Copy(PayLoad, PayLoadIdx, TempPayload, 0, StringLen)
        'Set the payload pointer past the string
        PayLoadIdx = TermIdx + 1 'Don't bother to add the terminator length or subtract the -1 for the actual char idx

        'How to convert it back to a string, (UTF8)
        Dim TheEncoding As New UTF8Encoding
        Return TheEncoding.GetString(TempPayload, 0, TempPayload.Length)

    End Function

    ''' <summary>
    ''' Stored as whole seconds since the Unix epoch, in 4 bytes through the Integer overload.
    ''' </summary>
    Public Sub AddPayloadUnixUTCTime(ByVal TheDateTime As DateTime)
        Dim UnixTime As Integer
        UnixTime = GetUTCUNIXTime(TheDateTime)
        AddPayloadInt(UnixTime)
    End Sub

    ''' <summary>
    ''' A stored zero is not converted; the function falls through and returns the default DateTime.
    ''' </summary>
    Public Function GetPayloadLocalDateTime() As DateTime

        'Provide the converion to Local
        Dim TheTime As Integer
        TheTime = GetPayloadInteger()
        ' The Integer is tested as a Boolean, so any nonzero value is true, negatives included.
        If TheTime Then
            Return GetLocalDateTime(TheTime)
        End If

    End Function

    ''' <summary>
    ''' Linear search by TypeName that returns False, the default, when nothing matches.
    ''' </summary>
    Public Function HasChild(ByVal ChildName As String) As Boolean

        If ChildPackets.Count > 0 Then
            Dim i As Integer
            For i = 0 To ChildPackets.Count - 1
                If CType(ChildPackets(i), ClassPacket).PacketHeader.TypeName = ChildName Then
                    Return True
                End If
            Next i
        End If

    End Function

    ''' <summary>
    ''' Returns the first child with that TypeName, so later duplicates are never returned.
    ''' </summary>
    Public Function GetChildByName(ByVal TheName As String) As ClassPacket

        If ChildPackets.Count > 0 Then
            Dim i As Integer
            For i = 0 To ChildPackets.Count - 1
                If CType(ChildPackets(i), ClassPacket).PacketHeader.TypeName = TheName Then
                    Return CType(ChildPackets(i), ClassPacket)
                End If
            Next i
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' The / operator gives a Double, so CInt rounds to the nearest second rather than truncating.
    ''' </summary>
    Private Function GetUTCUNIXTime(ByVal MyDateTime As DateTime) As Integer
        Return CInt((MyDateTime.ToUniversalTime().Ticks - Ticks1970) / 10000000)
    End Function

    ''' <summary>
    ''' The DateTime is built straight from ticks with Kind Unspecified, so it holds the UTC time
    ''' with no local conversion. The L suffix makes the multiplication 64-bit, and 86400 gives one
    ''' day after the epoch.
    ''' </summary>
    Private Function GetLocalDateTime(ByVal UTCUNIXTime As Integer) As DateTime

        'Note do not need to convert to local timezone
        Dim RetVal As New DateTime(Ticks1970 + (UTCUNIXTime * 10000000L))
        Return RetVal

    End Function

    ''' <summary>
    ''' Both constructors create the header and child list that SetUpHeader, HasChild and the
    ''' encoder use without null checks. This one leaves TypeName Nothing, which only end markers
    ''' tolerate, since SetUpHeader and EncodePacket exit before reading their names.
    ''' </summary>
    Public Sub New()
        PacketHeader = New ClassPacketHeader
        ChildPackets = New ArrayList(2)
    End Sub

    ''' <summary>
    ''' The name must be 1 to 8 characters to fit the header's 3-bit name field.
    ''' </summary>
    Public Sub New(ByVal ThePacketName As String)
        PacketHeader = New ClassPacketHeader
        PacketHeader.TypeName = ThePacketName
        ChildPackets = New ArrayList(2)
    End Sub

End Class
