Imports System.Net
Imports System.Net.Sockets
Imports DalbeBex

''' <summary>
''' A G2 hub played by a test, on loopback: it takes one leaf, answers its handshake as a G2 hub
''' does, keeps the packets the leaf sends, sends it packets, and rebuilds the leaf's query
''' table from its QHT packets. Packets are read and written with the program's own parser and
''' maker.
''' </summary>
Public Class FakeHub
    Implements IDisposable

    Public Const TableBytes As Integer = &H100000 \ 8

    ''' <summary>
    ''' The leaf's query table as the QHT packets so far make it.
    ''' </summary>
    Public ReadOnly Table(TableBytes - 1) As Byte
    Public ReadOnly Connected As New Threading.ManualResetEvent(False)

    Private ReadOnly Listener As TcpListener
    Private ReadOnly Reader As Threading.Thread
    Private ReadOnly Received As New Concurrent.BlockingCollection(Of ClassPacket)
    Private Link As TcpClient
    Private Frames As New List(Of Byte())

    Public Sub New(ByVal Port As Integer)
        ' The program finds the hub in its saved connection cache, as after an earlier session.
        Using W As New IO.BinaryWriter(IO.File.Create(IO.Path.Combine(Program.AppDir, "ConHubs.pg2")))
            W.Write(1) : W.Write(Now.ToString) : W.Write("127.0.0.1:" & Port) : W.Write(Now.ToString)
        End Using
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Reader = New Threading.Thread(AddressOf Run)
        Reader.IsBackground = True
        Reader.Start()
    End Sub

    Private Sub Run()
        Try
            Link = Listener.AcceptTcpClient()
            Dim Stream As NetworkStream = Link.GetStream()
            ReadHeaders(Stream)
            Dim Reply() As Byte = Text.Encoding.ASCII.GetBytes("GNUTELLA/0.6 200 OK" & vbCrLf & "Content-Type: application/x-gnutella2" & vbCrLf &
                "Accept: application/x-gnutella2" & vbCrLf & "X-Ultrapeer: True" & vbCrLf & vbCrLf)
            Stream.Write(Reply, 0, Reply.Length)
            ReadHeaders(Stream)
            Connected.Set()

            Dim Parser As New ClassPacketParser
            Dim Buffer(1 << 20) As Byte
            Dim Filled As Integer
            Do
                Dim Count As Integer = Stream.Read(Buffer, Filled, Buffer.Length - Filled)
                If Count = 0 Then Exit Do
                Filled += Count
                Dim Position As Integer = 0
                Do
                    Dim Start As Integer = Position
                    Dim Header As ClassPacketHeader = Parser.ParsePacketHeader(Buffer, Position, Filled, "")
                    Dim Packet As ClassPacket = Nothing
                    If Header IsNot Nothing Then Packet = Parser.ParsePacket(Buffer, Position, Filled, Header, Nothing, "")
                    If Packet Is Nothing Then Position = Start : Exit Do
                    Received.Add(Packet)
                Loop
                Array.Copy(Buffer, Position, Buffer, 0, Filled - Position)
                Filled -= Position
            Loop
        Catch ex As Exception
            ' The test ended the link.
        End Try
    End Sub

    Private Shared Sub ReadHeaders(ByVal Stream As NetworkStream)
        Dim Seen As String = ""
        Do Until Seen.EndsWith(vbCrLf & vbCrLf)
            Dim B As Integer = Stream.ReadByte()
            If B = -1 Then Throw New IO.EndOfStreamException
            Seen &= ChrW(B)
        Loop
    End Sub

    Public Sub Send(ByVal Packet As ClassPacket)
        Packet.SetUpHeader()
        Dim Bytes() As Byte = New ClassPacketMaker().EncodePacket(Packet)
        Link.GetStream().Write(Bytes, 0, Bytes.Length)
    End Sub

    ''' <summary>
    ''' The next packet of this name the leaf sends (others are passed over), or Nothing.
    ''' </summary>
    Public Function NextPacket(ByVal Name As String, Optional ByVal Seconds As Integer = 20) As ClassPacket
        Dim Until As DateTime = Now.AddSeconds(Seconds)
        Dim Packet As ClassPacket = Nothing
        Do While Received.TryTake(Packet, CInt(Math.Max(0, (Until - Now).TotalMilliseconds)))
            If Packet.PacketHeader.TypeName = Name Then Return Packet
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads QHT packets until a whole patch is in and XORs it into Table; a reset empties the
    ''' table first. Returns the patch's frames (payload of each), or Nothing.
    ''' </summary>
    Public Function NextPatch(Optional ByVal Seconds As Integer = 20) As List(Of Byte())
        Do
            Dim Packet As ClassPacket = NextPacket("QHT", Seconds)
            If Packet Is Nothing Then Return Nothing
            If Packet.PayLoad(0) = 0 Then
                Array.Clear(Table, 0, Table.Length)
                Continue Do
            End If
            Frames.Add(Packet.PayLoad)
            If Packet.PayLoad(1) < Packet.PayLoad(2) Then Continue Do
            Dim Patch() As Byte = Frames.SelectMany(Function(F) F.Skip(5)).ToArray()
            For i As Integer = 0 To Table.Length - 1
                Table(i) = Table(i) Xor Patch(i)
            Next
            Dim Done As List(Of Byte()) = Frames
            Frames = New List(Of Byte())
            Return Done
        Loop
    End Function

    ''' <summary>
    ''' Whether the table holds the keyword, at the slot the program's QHT builder hashes it to.
    ''' </summary>
    Public Function Holds(ByVal Keyword As String) As Boolean
        Dim One As New ClassQHTBuilder(20)
        One.Add(Keyword)
        Dim Slot() As Byte = One.GetQHT()
        Dim i As Integer = Array.FindIndex(Slot, Function(B) B <> 0)
        Return (Table(i) And Slot(i)) <> 0
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
        If Link IsNot Nothing Then Link.Close()
        Reader.Join(5000)
        IO.File.Delete(IO.Path.Combine(Program.AppDir, "ConHubs.pg2"))
    End Sub

End Class
