' Tracks which byte ranges of a download of MySize bytes are finished and which are in flight, and
' picks the next range to fetch from what a source offers. Each SetRange is folded into one of two
' ASet collections by union or difference: GotParts for completed data, GettingParts for ranges
' handed out. DownloadWhichPart subtracts both from a source's available set. A caller should
' therefore AddGetting a range when it is handed out and RemoveGetting it when that transfer ends,
' or the range stays excluded. AddGot raises AllDone once the completed ranges cover the whole
' file.
Imports _Module.DebugService
Imports DalbeBex.DataStructures
Imports DalbeBex.DataStructures.Sets

Namespace Transfers.Downloads

    Public Class PartManager

        Public MySize As Long
        Public IsAllDone As Boolean

        Public Event AllDone()

        Private GotParts As ASet
        Private GettingParts As ASet
        Public Sub New(ByRef TheSize As Long)
            MySize = TheSize
            GotParts = New ASet
            GettingParts = New ASet
        End Sub

        ''' <summary>
        ''' Returns the first range of Available minus completed and in-flight ranges, or Nothing
        ''' when nothing is left. TheGotParts replaces GotParts for that subtraction, so
        ''' IsThisLastPart can test a hypothetical completed set.
        ''' </summary>
        Public Function DownloadWhichPart(ByVal Available As ASet, Optional ByVal TheGotParts As ASet = Nothing) As SetRange
            If TheGotParts Is Nothing Then TheGotParts = GotParts

            Dim DLParts As ASet = Available.Difference(TheGotParts).Difference(GettingParts)
            If DLParts.SetRanges.Count = 0 Then Return Nothing

            Dim retval As SetRange = CType(DLParts.SetRanges(0), SetRange)
            Return retval
        End Function

        ''' <summary>
        ''' Treats ThePart as already complete and asks whether anything else would remain to fetch.
        ''' If not, it returns True; otherwise the function ends without a Return and yields the
        ''' Boolean default, False.
        ''' </summary>
        Public Function IsThisLastPart(ByVal ThePart As SetRange, ByVal AvailParts As ASet) As Boolean
            'add ThePart in to set excluding it from the download which part check
            Dim AA As New ASet
            AA.SetRanges.Add(ThePart)
            Dim Joined As ASet = GotParts.Union(AA)
            If DownloadWhichPart(AvailParts, Joined) Is Nothing Then Return True
        End Function

        Public Sub AddGot(ByVal Part As SetRange)
            If Part Is Nothing Then Exit Sub
            Dim MySet As New ASet
            MySet.SetRanges.Add(Part)
            GotParts = GotParts.Union(MySet)

            'check for file done
            If CType(GotParts.SetRanges(0), SetRange).Low = 0 And (CType(GotParts.SetRanges(0), SetRange).High + 1) = MySize Then
                IsAllDone = True
                RaiseEvent AllDone()
                Exit Sub
            End If

        End Sub

        Public Sub AddGot(ByVal Parts As ASet)
            If Parts Is Nothing Then Exit Sub

            GotParts = GotParts.Union(Parts)

            'check for file done
            If GotParts.SetRanges.Count <> 0 Then
                If CType(GotParts.SetRanges(0), SetRange).Low = 0 And (CType(GotParts.SetRanges(0), SetRange).High + 1) = MySize Then
                    IsAllDone = True
                    RaiseEvent AllDone()
                    Exit Sub
                End If
            End If

        End Sub

        Public Sub RemoveGot(ByVal Part As SetRange)
            If Part Is Nothing Then Exit Sub
            Dim MySet As New ASet
            MySet.SetRanges.Add(Part)
            GotParts = GotParts.Difference(MySet)
            ' Removing any completed range clears IsAllDone; only AddGot can set it and raise
            ' AllDone again.
            IsAllDone = False
        End Sub

        Public Sub AddGetting(ByVal Part As SetRange)
            If Part Is Nothing Then Exit Sub
            Dim MySet As New ASet
            MySet.SetRanges.Add(Part)
            GettingParts = GettingParts.Union(MySet)
        End Sub

        Public Sub RemoveGetting(ByVal Part As SetRange)
            If Part Is Nothing Then Exit Sub
            Dim MySet As New ASet
            MySet.SetRanges.Add(Part)
            GettingParts = GettingParts.Difference(MySet)
        End Sub

        ''' <summary>
        ''' Calls to this and to DebugWrite are dropped unless the DebugDownloadPartMan compilation
        ''' symbol is defined.
        ''' </summary>
        <Conditional("DebugDownloadPartMan")> _
        Private Sub DebugWriteASet(ByVal TheSet As ASet)
            Dim X As Integer
            Dim SR As SetRange
            For X = 0 To TheSet.SetRanges.Count - 1
                SR = CType(TheSet.SetRanges(X), SetRange)
            Next
        End Sub

        <Conditional("DebugDownloadPartMan")> _
        Private Sub DebugWrite(ByVal Text As String)
            DebugService.Write("Tranfers.DL.PartMan", Text, False)
        End Sub

    End Class

End Namespace
