''' <summary>
''' Keeps a keyword hash table, built by ClassQHTBuilder, and pushes it to connected sessions. Add,
''' Remove and Reset change the table under a lock on this instance and mark it changed; Poll,
''' called repeatedly, decides what to send. When the check interval has elapsed, Poll takes a
''' baseline snapshot if there is none and sends the full table to each session not yet marked as
''' having one. When the patch interval has elapsed and the table has changed, it XORs the new table
''' against the baseline and sends that patch only to sessions that already hold a table. Every
''' payload goes out in frames of at most 10000 bytes, deflated when CompressQHT is set.
''' </summary>
Public Class ClassQHTManager

    Private Const NumBits As Byte = 20
    Private OldQHT() As Byte
    Private QHT As ClassQHTBuilder
    Private LastQHTCheck As DateTime
    Private LastQHTPatch As DateTime
    Private QHTPatchInterval As TimeSpan
    Private QHTCheckInterval As TimeSpan
    Private QHTChanged As Boolean
    Private CompressQHT As Boolean


    Public Sub Add(ByVal Keyword As String)
        ' Add and Remove normalize the same way, so "Foo " removes what "foo" added.
        Keyword = Keyword.ToLower.Trim

        SyncLock Me
            QHT.Add(Keyword)
            QHTChanged = True
        End SyncLock
    End Sub

    Public Sub Remove(ByVal Keyword As String)
        Keyword = Keyword.ToLower.Trim

        SyncLock Me
            QHT.Remove(Keyword)
            QHTChanged = True
        End SyncLock
    End Sub

    Public Sub Reset()

        SyncLock Me
            ' The builder is replaced with an empty one of 2^NumBits entries; the changed flag
            ' makes the next due Poll patch every session down to the empty table.
            QHT = New ClassQHTBuilder(NumBits)
            QHTChanged = True
        End SyncLock

    End Sub

    Public Sub Poll()

        SyncLock Me
            Dim MySession As ClassConnectionSession
            ' Full sends happen only on this interval, so a new session waits up to one check
            ' interval for its table.
            If DateTime.Now.Subtract(LastQHTCheck).CompareTo(QHTCheckInterval) >= 0 Then
                LastQHTCheck = DateTime.Now

                ' The first snapshot becomes the baseline. The change flag is cleared because the
                ' full table about to be sent already holds every change.
                If OldQHT Is Nothing Then
                    OldQHT = QHT.GetQHT
                    QHTChanged = False
                End If

                Dim Sessions As ArrayList = G2ConnectionService.GetConnectedSessions
                For Each MySession In Sessions
                    ' A session is marked right after its full send, so it gets the full table
                    ' once and only patches afterwards.
                    If MySession.pQHTInfo.QHTsent = False Then
                        SendQHT(MySession)
                        MySession.pQHTInfo.QHTsent = True
                    End If
                Next
            End If

            If QHTChanged Then
                If DateTime.Now.Subtract(LastQHTPatch).CompareTo(QHTPatchInterval) >= 0 Then
                    LastQHTPatch = DateTime.Now
                    QHTChanged = False
                    ' The patch has one byte per table byte. For example, old 0x0F and new 0x0A
                    ' give 0x05, and 0x0F Xor 0x05 gives back 0x0A.
                    Dim NewQHT() As Byte = QHT.GetQHT
                    Dim Patch(UBound(NewQHT)) As Byte

                    If Not OldQHT Is Nothing Then
                        For I As Integer = 0 To UBound(NewQHT)
                            Patch(I) = CType((CType(OldQHT(I), UInt32) Xor CType(NewQHT(I), UInt32)), Byte)
                        Next
                    Else
                        ' With no baseline yet, the whole new table serves as the patch.
                        Patch = NewQHT
                    End If
                    ' The new table becomes the baseline both for the next patch and for full
                    ' sends to sessions that connect later. Those sessions therefore never miss a
                    ' change that has not yet been patched.
                    OldQHT = NewQHT

                    Dim Sessions As ArrayList = G2ConnectionService.GetConnectedSessions
                    For Each MySession In Sessions
                        If MySession.pQHTInfo.QHTsent = True Then
                            SendQHTPatch(MySession, Patch)
                        End If
                    Next
                End If
            End If
        End SyncLock
    End Sub

    Private Sub SendQHT(ByVal ConnectionSession As ClassConnectionSession)
        Dim QHTtoSend() As Byte

        If CompressQHT = True Then
            QHTtoSend = DeflateWriter2.Encode(OldQHT)
        Else
            QHTtoSend = OldQHT
        End If

        Dim qhtp As New ClassPacket("QHT")
        qhtp.AddPayloadByte(CByte(0))
        ' The value equals 2 to the power NumBits (20), matching the builder's size.
        qhtp.AddPayloadInt(&H100000)
        qhtp.AddPayloadByte(CByte(1))
        qhtp.SetUpHeader()
        ConnectionSession.SendPacket(qhtp)

        ' The header packet goes first, then the table frames; patches send frames only.
        SendSplitQHT(ConnectionSession, QHTtoSend)
    End Sub

    Private Sub SendQHTPatch(ByVal ConnectionSession As ClassConnectionSession, ByVal TheQHTPatch() As Byte)
        Dim QHTtoSend() As Byte

        If CompressQHT = True Then
            QHTtoSend = DeflateWriter2.Encode(TheQHTPatch)
        Else
            QHTtoSend = TheQHTPatch
        End If

        SendSplitQHT(ConnectionSession, QHTtoSend)

    End Sub

    Private Sub SendSplitQHT(ByVal ConnectionSession As ClassConnectionSession, ByVal TheQHT() As Byte)
        Dim TheQHTLength As Integer = TheQHT.Length
        Dim ConveyLength As Integer = 10000
        ' 25000 bytes give 25000 \ 10000 + 1 = 3 frames of 10000, 10000 and 5000 bytes. An exact
        ' multiple, such as 20000, gives a last frame with no bytes.
        Dim TotalFrames As Integer = CInt(TheQHT.Length \ ConveyLength) + 1

        ' One buffer is reused for every full frame. Only the last frame shrinks it with ReDim
        ' Preserve, after which the loop ends.
        Dim ConvBytes(ConveyLength - 1) As Byte
        For iFrame As Integer = 1 To TotalFrames
            Dim qhtp1 As New ClassPacket("QHT")
            ' Each frame carries its number starting at 1, the total frame count and the
            ' compression flag ahead of the data.
            qhtp1.AddPayloadByte(CByte(1))
            qhtp1.AddPayloadByte(CByte(iFrame))
            qhtp1.AddPayloadByte(CByte(TotalFrames))
            If CompressQHT Then
                qhtp1.AddPayloadByte(CByte(1))
            Else
                qhtp1.AddPayloadByte(CByte(0))
            End If 'Are you down with compression?
            qhtp1.AddPayloadByte(CByte(1))

            If iFrame = TotalFrames Then
                Array.Copy(TheQHT, (iFrame - 1) * ConveyLength, ConvBytes, 0, UBound(TheQHT) - ((iFrame - 1) * ConveyLength) + 1)
                ReDim Preserve ConvBytes(UBound(TheQHT) - ((iFrame - 1) * ConveyLength))
                qhtp1.AddPayloadBytes(ConvBytes)
            Else
                Array.Copy(TheQHT, (iFrame - 1) * ConveyLength, ConvBytes, 0, ConveyLength)
                qhtp1.AddPayloadBytes(ConvBytes)
            End If
            qhtp1.SetUpHeader()
            ConnectionSession.SendPacket(qhtp1)
        Next
    End Sub


    ''' <summary>
    ''' The Conditional attribute drops calls to both DebugWrite overloads unless the DebugQHTMan
    ''' symbol is defined.
    ''' </summary>
    <Conditional("DebugQHTMan")> _
    Private Sub DebugWrite(ByVal Text As String)
        DebugService.Write("QHT", Text, False)
    End Sub

    <Conditional("DebugQHTMan")> _
    Private Sub DebugWrite(ByVal Name As String, ByVal Text As String)
        DebugService.Write(Name, Text, False)
    End Sub


End Class
