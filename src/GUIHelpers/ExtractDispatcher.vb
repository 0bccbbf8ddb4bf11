Imports DalbeBex.Controls

Namespace GUIHelpers
Public Class ExtractDispatcher

  ''' <summary>
  ''' Stores a reference to the caller's ArrayList rather than a copy, so later additions or
  ''' removals there show up in GetItemFunc.
  ''' </summary>
  Private URLList As ArrayList
  ''' <summary>
  ''' Only the caller sets this; WhichItemAddedRemovedFunc simply hands it back.
  ''' </summary>
  Public ItemIndex As Integer

  Public Sub New(ByVal TheList As ArrayList)
    MyBase.New()
    URLList = TheList
  End Sub

  ''' <summary>
  ''' URLList entries must be System.Uri, or DirectCast throws. The key is the absolute URI, and the
  ''' cells are the file name followed by the full URI.
  ''' </summary>
  Public Function GetItemFunc(ByVal Index As Integer) As AdvListView.Entry
    ' A new font is made on each call and shared by both cells of the entry.
    Dim Fonts As New Font("Tahoma", 7.5, FontStyle.Regular)
    Dim Entry As New AdvListView.Entry(2)
    Entry.Key = DirectCast(URLList(Index), System.Uri).AbsoluteUri

    Dim Cell As New AdvListView.Cell(AdvListView.Cell.Types.TextCell)
    Cell.TextCell = New TextCell(GetFileName(DirectCast(URLList(Index), System.Uri)), Fonts)
    Cell.TextCell.ForeColor = Color.Green
    Entry.AddCell(Cell)

    Cell = New AdvListView.Cell(AdvListView.Cell.Types.TextCell)
    Cell.TextCell = New TextCell(DirectCast(URLList(Index), System.Uri).ToString, Fonts)
    Cell.TextCell.ForeColor = Color.DarkGray
    Entry.AddCell(Cell)

    Return Entry
  End Function

  Public Function WhichItemAddedRemovedFunc() As Integer
    Return ItemIndex
  End Function

  Private Function GetFileName(ByVal TheURI As System.Uri) As String
    Dim m1 As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(TheURI.AbsoluteUri, "http://((?<user>[^/@\?]*):(?<pass>[^/@\?]*)@)?(?<host>[^/:]*)(:(?<port>[^/]*))?(?<path>([^/?]*/)*)(?<file>[^?]*)(?<options>\?.*)?")
    Dim cap1 As System.Text.RegularExpressions.Group = m1.Groups("file")
    If cap1.Value <> "" Then Return cap1.Value
    Return "?"
  End Function

End Class
End Namespace
