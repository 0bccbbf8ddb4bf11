Imports System.Runtime.InteropServices

''' <summary>
''' Compresses a byte array in one call through a native compress routine; the private constructor
''' leaves only the shared Encode for use.
''' </summary>
Public Class DeflateWriter2
    Private Const Z_OK As Integer = 0
    Private Const Z_STREAM_END As Integer = 1
    Private Const Z_NEED_DICT As Integer = 2
    Private Const Z_ERRNO As Integer = -1
    Private Const Z_STREAM_ERROR As Integer = -2
    Private Const Z_DATA_ERROR As Integer = -3
    Private Const Z_MEM_ERROR As Integer = -4
    Private Const Z_BUF_ERROR As Integer = -5
    Private Const Z_VERSION_ERROR As Integer = -6

    ''' <summary>
    ''' dest receives the output, and destLen passes in its size and comes back holding the count
    ''' written; the Z_ constants name the codes it returns.
    ''' </summary>
    <DllImport("DalbeBex.dll", EntryPoint:="compress")> _
    Private Shared Function CompressByteArray(ByVal dest() As Byte, ByRef destLen As Integer, ByVal src() As Byte, ByVal srcLen As Integer) As Integer
    End Function

    Public Shared Function Encode(ByVal InBytes() As Byte) As Byte()
        Dim DestLength, Result As Integer
        ' A VB array bound is its last index, so this buffer is one byte longer than the input;
        ' 100 input bytes give 101.
        Dim DestBytes(InBytes.Length) As Byte
        DestLength = DestBytes.Length
        Result = CompressByteArray(DestBytes, DestLength, InBytes, InBytes.Length)
        ' Z_BUF_ERROR means the output did not fit. The buffer is rebuilt at twice its length plus
        ' one (101, then 203, then 407), and compression restarts from the input; any other code
        ' ends the loop.
        While Result = Z_BUF_ERROR
            ReDim DestBytes(DestBytes.Length * 2)
            DestLength = DestBytes.Length
            Result = CompressByteArray(DestBytes, DestLength, InBytes, InBytes.Length)
        End While
        If Result = Z_OK Then
            If DestBytes.Length <> DestLength Then
                ' Trims to the count written, so callers get only the compressed bytes.
                ReDim Preserve DestBytes(DestLength - 1)
            End If
            Return DestBytes
        End If
        ' Any result other than Z_OK surfaces as DeflateException.
        Throw New DeflateException("Error Deflating")
    End Function

    Private Sub New()
    End Sub
End Class

Public Class ClassDeflateReader2
    Private Const Z_OK As Integer = 0
    Private Const Z_STREAM_END As Integer = 1
    Private Const Z_NEED_DICT As Integer = 2
    Private Const Z_ERRNO As Integer = -1
    Private Const Z_STREAM_ERROR As Integer = -2
    Private Const Z_DATA_ERROR As Integer = -3
    Private Const Z_MEM_ERROR As Integer = -4
    Private Const Z_BUF_ERROR As Integer = -5
    Private Const Z_VERSION_ERROR As Integer = -6

    <DllImport("DalbeBex.DLL", EntryPoint:="uncompress")> _
    Private Shared Function UncompressByteArray(ByVal dest() As Byte, ByRef destLen As Integer, ByVal src() As Byte, ByVal srcLen As Integer) As Integer
    End Function

    Public Sub New()
    End Sub

    Public Function DecodeData(ByVal InBytes() As Byte) As IO.MemoryStream
        Dim DestLength, Result As Integer
        ' Starts at twice the input length plus one, since expanded output is expected to outgrow
        ' its compressed input.
        Dim DestBytes(InBytes.Length * 2) As Byte
        DestLength = DestBytes.Length
        Result = UncompressByteArray(DestBytes, DestLength, InBytes, InBytes.Length)
        While Result = Z_BUF_ERROR
            ReDim DestBytes(DestBytes.Length * 2)
            DestLength = DestBytes.Length
            Result = UncompressByteArray(DestBytes, DestLength, InBytes, InBytes.Length)
        End While
        If Result = Z_OK Then
            Dim OutStream As New IO.MemoryStream
            ' Write leaves the stream positioned at its end, so a reader must seek to 0 first.
            OutStream.Write(DestBytes, 0, DestLength)
            Return OutStream
        End If
        Throw New DeflateException("Error Inflating")
    End Function
End Class

Friend Class DeflateException : Inherits ApplicationException
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class
