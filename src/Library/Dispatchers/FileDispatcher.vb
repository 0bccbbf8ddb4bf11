Imports DalbeBex.Controls
Imports DalbeBex.Controls.AdvListView
Imports DalbeBex.Controls.Dispatchers

Namespace Library.Dispatchers
    ''' <summary>
    ''' Feeds the library file list from one Folder. Each File becomes a row keyed by its file name,
    ''' so the selected key can be passed straight to Folder.GetFile.
    ''' </summary>
    Public Class FileDispatcher : Inherits Dispatcher

        Public Sub New(ByVal TheItemAddedDelegate As EventHandler, ByVal TheItemRemovedDelegate As EventHandler, ByVal TheItemChangedDelegate As EventHandler)

            MyBase.New(FormMain.FormInstance, TheItemAddedDelegate, TheItemRemovedDelegate, TheItemChangedDelegate)

        End Sub

        ''' <summary>
        ''' The item must be a File or the cast throws, and the list shows a blank row. Two cells
        ''' in column order: name, then size ("?B" while the size is not known).
        ''' </summary>
        Protected Overrides Function BuildItem(ByVal TheItem As Object) As Object

            Static NameFont As New Font("Tahoma", 8, FontStyle.Regular)
            Static SizeFont As New Font("Tahoma", 7, FontStyle.Italic)

            Dim TheFile As File = CType(TheItem, File)
            Dim TheName As String = TheFile.FileName
            Dim TheSize As Long = TheFile.Size

            Dim NewEntry As New Entry(2)
            NewEntry.Key = TheName

            NewEntry.AddCell(New Cell(New TextCell(TheName, NameFont)))

            If TheSize < 0 Then
                NewEntry.AddCell(New Cell(New TextCell("?B", SizeFont)))
            Else
                NewEntry.AddCell(New Cell(New TextCell(Util.Util.FriendlyFileSize(TheSize), SizeFont)))
            End If

            Return NewEntry

        End Function

    End Class

End Namespace
