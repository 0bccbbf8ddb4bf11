Imports System.Net.Sockets

''' <summary>
''' A plain HTTP/1.1 client on a socket of its own, as curl is: sends a GET with the given extra
''' header lines and reads the status line, the headers and the body until Content-Length or the
''' end of the connection.
''' </summary>
Public Class Http
    Implements IDisposable

    Public Status As Integer
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Body As Byte()
    Private ReadOnly Client As TcpClient
    Private ReadOnly Stream As NetworkStream

    Public Sub New(ByVal Host As Net.IPEndPoint)
        Client = New TcpClient()
        Client.Connect(Host)
        Client.ReceiveTimeout = 30000
        Stream = Client.GetStream()
    End Sub

    Public Sub Send(ByVal Path As String, ByVal ParamArray HeaderLines() As String)
        Dim Request As String = "GET " & Path & " HTTP/1.1" & vbCrLf & "Host: test" & vbCrLf & "User-Agent: TransferTests" & vbCrLf
        For Each Line As String In HeaderLines
            Request &= Line & vbCrLf
        Next
        Dim Bytes() As Byte = Text.Encoding.ASCII.GetBytes(Request & vbCrLf)
        Stream.Write(Bytes, 0, Bytes.Length)
    End Sub

    ''' <summary>
    ''' Reads one answer; False when the server closed (or reset) the connection first.
    ''' </summary>
    Public Function Receive() As Boolean
        Dim Head As New Text.StringBuilder
        Do Until Head.ToString.EndsWith(vbCrLf & vbCrLf)
            Dim B As Integer
            Try
                B = Stream.ReadByte()
            Catch ex As IO.IOException
                B = -1
            End Try
            If B = -1 Then Return False
            Head.Append(ChrW(B))
        Loop
        Dim Lines() As String = Head.ToString.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Status = Integer.Parse(Lines(0).Split(" "c)(1))
        Headers.Clear()
        For Each Line As String In Lines.Skip(1)
            Dim Colon As Integer = Line.IndexOf(":"c)
            Headers(Line.Substring(0, Colon)) = Line.Substring(Colon + 1).Trim
        Next
        Dim Data As New IO.MemoryStream
        ' A reply on a kept-alive connection without Content-Length has no body (the upload
        ' server's 503 and 404 are such); otherwise the body runs to the end of the connection.
        Dim Length As Long = Long.MaxValue
        If Headers.ContainsKey("Content-Length") Then
            Length = Long.Parse(Headers("Content-Length"))
        ElseIf Headers.ContainsKey("Connection") AndAlso Headers("Connection") = "Keep-Alive" Then
            Length = 0
        End If
        Dim Buffer(65535) As Byte
        Do While Data.Length < Length
            Dim N As Integer = Stream.Read(Buffer, 0, CInt(Math.Min(Buffer.Length, Length - Data.Length)))
            If N = 0 Then Exit Do
            Data.Write(Buffer, 0, N)
        Loop
        Body = Data.ToArray
        Return True
    End Function

    ''' <summary>
    ''' One request on a new connection; the answer's fields are filled in.
    ''' </summary>
    Public Shared Function [Get](ByVal Host As Net.IPEndPoint, ByVal Path As String, ByVal ParamArray HeaderLines() As String) As Http
        Dim Answer As New Http(Host)
        Answer.Send(Path, HeaderLines)
        Answer.Receive()
        Answer.Dispose()
        Return Answer
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
    End Sub

End Class
