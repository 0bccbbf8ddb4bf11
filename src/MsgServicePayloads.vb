' Payload classes passed between threads through the message service. They cover a parsed TCP
' packet with its session, search identifiers and search-start parameters. The last one is the
' console line record that the packet processor fills in and posts to the UI.
Imports DalbeBex.Library
Imports DalbeBex.SearchResults

Public Class ClassTCPPacket
    Public Packet As ClassPacket
    Public ConnectionSession As ClassConnectionSession
End Class
Public Class ClassPLWhichSearch
	Public GUID As Guid
End Class
Public Class ClassPLDownloadSearch
	Public GUID As Guid
	Public Key As String
End Class
Public Class ClassPLBeginSearch
    Public GUID As Guid
    Public URNs() As URN
    Public Interest() As String
    Public GenericSearchText As String
    Public SchemaType As DalbeBex.Library.Schema.Schema.SchemaTypes
    Public SearchDispatcher As ClassSearchResultsDispatcher
    Public StatusDispatcher As UIHelpers.SearchDispatcher
End Class

Public Class ClassFMConsolePayload
    Public Message As String
    Public MessageType As DalbeBex.GUIHelpers.ClassConsoleHelper.EnumSections
    Public MessageColor As Drawing.Color
End Class
