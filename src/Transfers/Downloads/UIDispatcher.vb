' Builds four-column rows (name, size, status, percent) for a download list view from
' DownloadSession objects, which it fetches through delegates handed to Register. It also passes
' item added, removed and changed notifications to the list view on the main form's thread.
' Register must run before GetItemDelFunc, since the GetItemAt delegate is Nothing until then.
' Each notification first stores its index in WhichItem and then invokes a handler that takes no
' index; WhichItemAddedRemovedDelFunc returns that stored index.
Imports DalbeBex.Controls.AdvListView
Imports DalbeBex.Controls
Imports System.Drawing

Namespace Transfers.Downloads
Public Class UIDispatcher

    ''' <summary>
    ''' Index of the most recently notified item, written by ItemAdded, ItemRemoved and ItemChanged
    ''' just before each Invoke, because the EventHandler they invoke carries no index.
    ''' </summary>
    Public WhichItem As Integer

    Private MyDownloadListView As DalbeBex.Controls.AdvListView.AdvListView3
    Private MyUIForm As FormMain

    Public Sub New(ByVal TheDownloadListView As DalbeBex.Controls.AdvListView.AdvListView3, ByVal TheUIForm As FormMain)
        MyDownloadListView = TheDownloadListView
        MyUIForm = TheUIForm
    End Sub

    ''' <summary>
    ''' Set only by Register; GetItemDelFunc calls GetItemAt directly, so it fails if Register has
    ''' not run yet.
    ''' </summary>
    Protected GetItemAt As GetItemAtDelegateType
    Protected GetItemCount As GetItemCountDelegateType

    Delegate Function GetItemAtDelegateType(ByVal Index As Integer) As DownloadSession
    Delegate Function GetItemCountDelegateType() As Integer

    ''' <summary>
    ''' Turns the session at Index into an entry keyed by its MyDownloadID. Both branches add
    ''' exactly four cells in the same order as BlankEntry's column list, so every row lines up with
    ''' the list view's columns.
    ''' </summary>
    Public Function GetItemDelFunc(ByVal Index As Integer) As Entry
        Dim DLSes As DownloadSession = GetItemAt(Index)

        ' Static locals are created on the first call and then reused by every later call on this
        ' instance, instead of allocating six fonts for each row.
        Static NameJunkStyle As New Font("Tahoma", 8, FontStyle.Regular)
        Static NameStyle As New Font("Tahoma", 8, FontStyle.Bold)
        Static ItalicFont As New Font("Tahoma", 7, FontStyle.Italic)
        Static ItalicBoldFont As New Font("Tahoma", 7, FontStyle.Bold Or FontStyle.Italic)
        Static BoldFont As New Font("Tahoma", 7, FontStyle.Bold)
        Static StatusStyle As New Font("Tahoma", 7, FontStyle.Regular)

        Dim NewEntry As New Entry(4)
        NewEntry.Key = DLSes.MyDownloadID

        Dim newCell As DalbeBex.Controls.AdvListView.Cell

        ' An initializing session gets placeholder cells ("?B", "?%") and no file name, because
        ' none of the session's file data is read in this branch.
        If DLSes.MyStatus.CurrentStatus = DLSes.MyStatus.CurrentStatusEnum.Initializing Then
            newCell = New DalbeBex.Controls.AdvListView.Cell(New TextCell("", NameStyle))
            NewEntry.AddCell(newCell)

            newCell = New DalbeBex.Controls.AdvListView.Cell(Controls.AdvListView.Cell.Types.TextCell)
            newCell.TextCell = New TextCell("?B", NameJunkStyle)
            NewEntry.AddCell(newCell)

            newCell = New DalbeBex.Controls.AdvListView.Cell(Controls.AdvListView.Cell.Types.TextCell)
            newCell.TextCell = New TextCell("Initializing...", ItalicBoldFont)
            newCell.TextCell.ForeColor = Color.Gray
            NewEntry.AddCell(newCell)

            newCell = New DalbeBex.Controls.AdvListView.Cell(New TextCell("?%", ItalicFont))
            NewEntry.AddCell(newCell)
        Else

            Dim TheSize As Int64

            newCell = New DalbeBex.Controls.AdvListView.Cell(New TextCell(DLSes.MyFile.FileName, NameStyle))
            ' Paused sessions grey out the name, size and percent cells; the status cell is greyed
            ' in its own Paused case below.
            If DLSes.MyStatus.CurrentStatus = DLSes.MyStatus.CurrentStatusEnum.Paused Then
                newCell.TextCell.ForeColor = Color.Gray
            End If
            NewEntry.AddCell(newCell)

            newCell = New DalbeBex.Controls.AdvListView.Cell(Controls.AdvListView.Cell.Types.TextCell)
            ' A size of -1 is shown as "?B" in the plain style; any other size goes through
            ' FriendlyFileSize in italics.
            If DLSes.MyFile.Size = -1 Then
                newCell.TextCell = New TextCell("?B", NameJunkStyle)
            Else
                newCell.TextCell = New TextCell(Util.Util.FriendlyFileSize(DLSes.MyFile.Size), ItalicFont)
            End If
            If DLSes.MyStatus.CurrentStatus = DLSes.MyStatus.CurrentStatusEnum.Paused Then
                newCell.TextCell.ForeColor = Color.Gray
            End If
            NewEntry.AddCell(newCell)

            newCell = New DalbeBex.Controls.AdvListView.Cell(Controls.AdvListView.Cell.Types.TextCell)
            ' Each status gets its own wording, font and colour. For example, Queued with
            ' LowestQueuePosition 3, LowestQueueLength 12 and SourceCount 5 reads "Queued in 3 of
            ' 12 (5 sources)" in black.
            Select Case DLSes.MyStatus.CurrentStatus
                Case DLSes.MyStatus.CurrentStatusEnum.Waiting
                    newCell.TextCell = New TextCell("Waiting (" & DLSes.MyStatus.SourceCount & " sources)", ItalicFont)
                    newCell.TextCell.ForeColor = Color.Gray
                Case DLSes.MyStatus.CurrentStatusEnum.Connecting
                    newCell.TextCell = New TextCell("Connecting (" & DLSes.MyStatus.SourceCount & " sources)", ItalicBoldFont)
                    newCell.TextCell.ForeColor = Color.Gray
                Case DLSes.MyStatus.CurrentStatusEnum.Queued
                    newCell.TextCell = New TextCell("Queued in " & DLSes.MyStatus.LowestQueuePosition & " of " & DLSes.MyStatus.LowestQueueLength & " (" & DLSes.MyStatus.SourceCount & " sources)", ItalicFont)
                    newCell.TextCell.ForeColor = Color.Black
                Case DLSes.MyStatus.CurrentStatusEnum.Downloading
                    ' The text is the same for one source or for several. Only the colour differs:
                    ' black for exactly one downloading source, green for two or more.
                    If DLSes.MyStatus.DownloadingSources = 1 Then
                        newCell.TextCell = New TextCell("Downloading from " & DLSes.MyStatus.DownloadingSources & " of " & DLSes.MyStatus.SourceCount & " sources", StatusStyle)
                        newCell.TextCell.ForeColor = Color.Black
                    ElseIf DLSes.MyStatus.DownloadingSources >= 2 Then
                        newCell.TextCell = New TextCell("Downloading from " & DLSes.MyStatus.DownloadingSources & " of " & DLSes.MyStatus.SourceCount & " sources", StatusStyle)
                        newCell.TextCell.ForeColor = Color.Green
                    End If
                Case DLSes.MyStatus.CurrentStatusEnum.Searching
                    newCell.TextCell = New TextCell("Searching... (" & DLSes.MyStatus.SourceCount & " sources)", ItalicBoldFont)
                    newCell.TextCell.ForeColor = Color.Blue
                Case DLSes.MyStatus.CurrentStatusEnum.Verifying
                    newCell.TextCell = New TextCell("Verifying...", BoldFont)
                    newCell.TextCell.ForeColor = Color.Green
                Case DLSes.MyStatus.CurrentStatusEnum.Paused
                    newCell.TextCell = New TextCell("Paused (" & DLSes.MyStatus.SourceCount & " sources)", ItalicFont)
                    newCell.TextCell.ForeColor = Color.Gray
            End Select
            NewEntry.AddCell(newCell)

            ' DownloadedPercent is shown as is with a "%" suffix and no further formatting.
            newCell = New DalbeBex.Controls.AdvListView.Cell(New TextCell(DLSes.MyStatus.DownloadedPercent.ToString & "%", ItalicFont))
            If DLSes.MyStatus.CurrentStatus = DLSes.MyStatus.CurrentStatusEnum.Paused Then
                newCell.TextCell.ForeColor = Color.Gray
            End If
            NewEntry.AddCell(newCell)

        End If

        Return NewEntry


    End Function

    ''' <summary>
    ''' Builds a four-column row marked "Internal Error" in the columns listed below. Unlike
    ''' GetItemDelFunc, it creates a new font on each call.
    ''' </summary>
    Private Function BlankEntry() As Entry
        Dim newCell As DalbeBex.Controls.AdvListView.Cell

        Dim TextCellStyle As New Font("Tahoma", 7, FontStyle.Regular)

        '****Create a new entry*********************************************
        Dim NewEntry As New Entry(4)

        'Columns
        '0- Filename
        '1- File Size
        '2- Status
        '3- Percent

        newCell = New DalbeBex.Controls.AdvListView.Cell(New TextCell("", TextCellStyle))
        NewEntry.AddCell(newCell)

        newCell = New DalbeBex.Controls.AdvListView.Cell(Controls.AdvListView.Cell.Types.TextCell)
        newCell.TextCell = New TextCell("?B", TextCellStyle)
        NewEntry.AddCell(newCell)

        newCell = New DalbeBex.Controls.AdvListView.Cell(Controls.AdvListView.Cell.Types.TextCell)
        newCell.TextCell = New TextCell("Internal Error", TextCellStyle)
        NewEntry.AddCell(newCell)

        newCell = New DalbeBex.Controls.AdvListView.Cell(New TextCell("?%", TextCellStyle))
        NewEntry.AddCell(newCell)

        Return NewEntry
    End Function

    '****WhichItem passing functions, to avoid Invoking for each event
    '****(Note that events are not allowed to be Invoked)
    Public Function WhichItemAddedRemovedDelFunc() As Integer
        Return WhichItem
    End Function

    '****End WhichItem functions
    Public Sub ItemAdded(ByVal Index As Integer)
        WhichItem = Index
        If MyUIForm.Exiting = False Then
            MyUIForm.Invoke(New EventHandler(AddressOf MyDownloadListView.ItemAdded))
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as ItemAdded: WhichItem must be set before the Invoke so the list view's
    ''' ItemRemoved sees this index.
    ''' </summary>
    Public Sub ItemRemoved(ByVal Index As Integer)
        WhichItem = Index
        If MyUIForm.Exiting = False Then
            MyUIForm.Invoke(New EventHandler(AddressOf MyDownloadListView.ItemRemoved))
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as ItemAdded, forwarding to the list view's ItemChanged.
    ''' </summary>
    Public Sub ItemChanged(ByVal Index As Integer)
        WhichItem = Index
        If MyUIForm.Exiting = False Then
            MyUIForm.Invoke(New EventHandler(AddressOf MyDownloadListView.ItemChanged))
        End If
    End Sub

    ''' <summary>
    ''' Supplies the item source for GetItemDelFunc. It is Overridable, so a derived dispatcher can
    ''' change how the delegates are stored. A second call replaces both delegates.
    ''' </summary>
    Public Overridable Sub Register(ByVal TheGetItemAtDelegate As GetItemAtDelegateType, ByVal TheGetItemCountDelegate As GetItemCountDelegateType)

        GetItemAt = TheGetItemAtDelegate
        GetItemCount = TheGetItemCountDelegate

    End Sub


End Class
End Namespace
