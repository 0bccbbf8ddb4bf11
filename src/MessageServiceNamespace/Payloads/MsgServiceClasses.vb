' Download request payloads. One describes the target by address: URI, URL text, host endpoint or
' name, and file name. The other describes it by file identity, with three URN fields and its
' search results.
Imports DalbeBex.Library.LibraryIO
Imports DalbeBex.SearchResults

Namespace MessageServiceNamespace.Payloads
    Public Class DownloadURL
        Public TheURI As Uri
        Public TheURL As String
        Public TheHostIP As Net.IPEndPoint
        Public TheHostName As String
        Public TheFileName As String
    End Class
    Public Class Download
        Public DownloadID As Integer
        Public FileName As String
        Public Size As Long
        Public URNSHA1 As URN
        Public URNBP As URN
        Public URNTTR As URN
        Public SearchResults() As StructSearchResult
    End Class
End Namespace
