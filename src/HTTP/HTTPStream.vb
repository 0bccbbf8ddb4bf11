' Presents a connected socket as a read/write Stream whose reads first return bytes received
' before the stream was built, then continue from the socket. Read and BeginRead copy from
' MyInitialData, advance MyInitialDataPos and drop the array once it is used up. Only then do they
' ask the socket for whatever count is left. ReadBytes holds the count of the latest read, so each
' BeginRead must be ended by its EndRead before the next Read or BeginRead starts. Writes and
' their async forms go straight to the socket.
Imports System.IO
Imports System.Net.Sockets

Namespace HTTP

    Public Class HTTPStream
        Inherits Stream

        Dim MySocket As Socket
        Dim MyInitialData As Byte()
        ''' <summary>
        ''' Index of the next unread byte in MyInitialData; it only has meaning while the array is
        ''' not Nothing.
        ''' </summary>
        Dim MyInitialDataPos As Int32
        ''' <summary>
        ''' Bytes delivered by the current read. Each Read and BeginRead resets it, and EndRead adds
        ''' it to the socket's count.
        ''' </summary>
        Dim ReadBytes As Integer

        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' TheInitialData may be Nothing when no bytes were taken from the socket beforehand; the
        ''' socket is used as given.
        ''' </summary>
        Public Sub New(ByVal TheSocket As Socket, ByVal TheInitialData As Byte())
            MyBase.New()
            MySocket = TheSocket
            MyInitialData = TheInitialData
        End Sub

        Public Overloads Overrides ReadOnly Property CanRead() As Boolean
            Get
                Try
                    ' Readable while initial data remains or the socket is connected; this does
                    ' not wait for data to arrive.
                    Return (MyInitialData IsNot Nothing) OrElse MySocket.Connected
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        Public Overloads Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overloads Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Try
                    ' Poll with a negative timeout waits without limit until the socket can be
                    ' sent on; any exception is reported as False.
                    Return MySocket.Poll(-1, SelectMode.SelectWrite)
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property


        Public Overloads Overrides Sub Flush()
        End Sub

        Public Overloads Overrides ReadOnly Property Length() As Long
            Get
                Return -1
            End Get
        End Property


        Public Overloads Overrides Property Position() As Long
            Get
                Return -1
            End Get
            Set(ByVal Value As Long)
                'We cannot reposition the stream
            End Set
        End Property

        Public Function AvailableRead() As Boolean
            If MyInitialData IsNot Nothing Then Return True
            Try
                ' Available throws once the socket is closed or disposed, and that is reported as
                ' no data.
                Return (MySocket.Available <> 0)
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Overloads Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            ReadBytes = 0
            ' Example: with 10 initial bytes and count 4, bytes 0 to 3 are copied, the position
            ' moves to 4 and count falls to 0, so the socket is not touched. A following read of
            ' 100 copies the last 6, drops the array and asks the socket for up to 94 bytes at
            ' offset + 6.
            If MyInitialData IsNot Nothing AndAlso MyInitialDataPos < MyInitialData.Length Then
                Dim TotalUnread As Integer = MyInitialData.Length - MyInitialDataPos
                Dim ToRead As Integer = TotalUnread
                If ToRead > count Then ToRead = count

                Array.Copy(MyInitialData, MyInitialDataPos, buffer, offset, ToRead)
                MyInitialDataPos += ToRead
                offset += ToRead
                count -= ToRead
                ReadBytes += ToRead

                If MyInitialDataPos >= MyInitialData.Length Then MyInitialData = Nothing
            End If

            If count > 0 Then
                Try
                    'have to use poll() to check if the socket's readable
                    'To avoid blocking, if data's been sent and msg length > amnt of data initially sent. OR reading after socket's closed.

                    If MySocket.Poll(10, SelectMode.SelectRead) = True Then
                        ' Capping the request at Available keeps Receive from waiting for more
                        ' than is buffered. If the peer closed, Poll reports readable with
                        ' Available 0. Both that case and no data within the 10 microsecond poll
                        ' return only the initial-data count, which can be 0.
                        Dim TotalAvail As Integer = MySocket.Available
                        If count > TotalAvail Then count = TotalAvail
                        ReadBytes += MySocket.Receive(buffer, offset, count, SocketFlags.None)
                    End If
                Catch ex As Exception
                    ' Once some initial bytes were copied, a socket error is dropped so the caller
                    ' still gets them. With nothing copied, it surfaces as an IOException.
                    If ReadBytes = 0 Then Throw New IOException(ex.Message, ex)
                End Try

            End If
            Return ReadBytes

        End Function


        Public Overloads Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
            Return -1
        End Function


        Public Overloads Overrides Sub SetLength(ByVal value As Long)
        End Sub


        Public Overloads Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            ' Send errors are not caught here and reach the caller.
            MySocket.Send(buffer, offset, count, SocketFlags.None)
        End Sub


        ''' <summary>
        ''' Initial data is copied synchronously and counted in ReadBytes. The socket receive only
        ''' covers what remains, if anything does. The socket's IAsyncResult, or a completed one,
        ''' is returned for EndRead.
        ''' </summary>
        Public Overloads Overrides Function BeginRead(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
            ReadBytes = 0
            If MyInitialData IsNot Nothing AndAlso MyInitialDataPos < MyInitialData.Length Then
                Dim TotalUnread As Integer = MyInitialData.Length - MyInitialDataPos
                Dim ToRead As Integer = TotalUnread
                If ToRead > count Then ToRead = count

                Array.Copy(MyInitialData, MyInitialDataPos, buffer, offset, ToRead)
                MyInitialDataPos += ToRead
                offset += ToRead
                count -= ToRead
                ReadBytes += ToRead

                If MyInitialDataPos >= MyInitialData.Length Then MyInitialData = Nothing
            End If

            If count = 0 Then
                ' The initial data filled the read, so it is done now; a receive of nothing would
                ' wait for data that is not needed.
                Dim Done As New Threading.Tasks.TaskCompletionSource(Of Integer)(state)
                Done.SetResult(0)
                If callback IsNot Nothing Then callback(Done.Task)
                Return Done.Task
            End If
            ' Offset and count were already moved past the copied initial bytes, so socket bytes
            ' land right after them in buffer.
            Return MySocket.BeginReceive(buffer, offset, count, SocketFlags.None, callback, state)
        End Function


        Public Overloads Overrides Function EndRead(ByVal asyncResult As IAsyncResult) As Integer
            ' A Task can only come from BeginRead's completed path, where every byte came from
            ' initial data. Otherwise, for example, 6 initial bytes plus 20 received return 26.
            If TypeOf asyncResult Is Threading.Tasks.Task Then Return ReadBytes
            Return MySocket.EndReceive(asyncResult) + ReadBytes
        End Function


        ''' <summary>
        ''' Returns the socket's IAsyncResult, as BeginRead does, for EndWrite.
        ''' </summary>
        Public Overloads Overrides Function BeginWrite(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
            Return MySocket.BeginSend(buffer, offset, count, SocketFlags.None, callback, state)
        End Function


        Public Overloads Overrides Sub EndWrite(ByVal asyncResult As IAsyncResult)
            MySocket.EndSend(asyncResult)
        End Sub

    End Class
End Namespace
