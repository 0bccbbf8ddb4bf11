Namespace DataStructures.Sets
''' <summary>
''' Holds one inclusive range of whole numbers from Low to High. Each operation builds a new range
''' from two ranges and leaves both inputs unchanged; it returns Nothing when the inputs do not
''' overlap or the result is empty.
''' </summary>
Public Class SetRange  'Annotated Set
    'Define As In|Greater|Big|One Forward|After Backward|Huge|Large Order|Giant|Gigantic|Immense

    'MultiByte Support is Assumed, willing to change so easy.  Everything must be less than the next to play
    '' we must be able to say what the next segment is, so we range this
    '' other words do not effect there order sequencing or acquired multibyte lengthing
    '' Reference Annotated Sets for example or to a homeomorphy to describe the algorithm involved
    '' Do not want to use an extension protocol to adapt to multibytes due to complexities
    '' Any application that you plan adapting to Net is better off hard adapted to net language as a standard
    Public Low As Long
    Public High As Long
    'Integer in Connection-less and MultiByte in Connection-Oriented

    Public Function Union(ByVal OtherSetRange As SetRange) As SetRange
        Dim NewSemiGroupRange As New SetRange
        ' Ranges that only touch count as apart. 1-3 and 4-6 give Nothing here, since 3 < 4, while
        ' 1-5 and 4-9 give 1-9.
        If High < OtherSetRange.Low Or OtherSetRange.High < Low Then
            Union = Nothing
            Exit Function
        Else
            If Low < OtherSetRange.Low Then
                NewSemiGroupRange.Low = Low
            Else
                NewSemiGroupRange.Low = OtherSetRange.Low
            End If
            If High > OtherSetRange.High Then
                NewSemiGroupRange.High = High
            Else
                NewSemiGroupRange.High = OtherSetRange.High
            End If
        End If
        Union = NewSemiGroupRange
    End Function
    Public Function Intersection(ByVal OtherSetRange As SetRange) As SetRange
        Dim NewSemiGroupRange As New SetRange
        ' This uses the same overlap test as Union. For 1-5 and 4-9, the larger Low and smaller
        ' High give 4-5.
        If High < OtherSetRange.Low Or OtherSetRange.High < Low Then
            Intersection = Nothing
            Exit Function
        Else
            If Low < OtherSetRange.Low Then
                NewSemiGroupRange.Low = OtherSetRange.Low
            Else
                NewSemiGroupRange.Low = Low
            End If
            If High > OtherSetRange.High Then
                NewSemiGroupRange.High = OtherSetRange.High
            Else
                NewSemiGroupRange.High = High
            End If
        End If
        Intersection = NewSemiGroupRange
    End Function

    'Difference/RelativeComplement

    Public Function Difference(ByVal OtherSetRange As SetRange) As SetRange
        Dim NewSemiGroupRange As New SetRange
        'Normal Difference (AND NOT)
        'Applies First Set minus the second sets elements FROM the first
        'Medium Overlap
        If High < OtherSetRange.Low Or OtherSetRange.High < Low Then
            ' Disjoint inputs leave this range whole, returned as a new copy rather than Me.
            Difference = New SetRange(Low, High)
            Exit Function
        ElseIf Low < OtherSetRange.Low And High <= OtherSetRange.High Then
            ' The other range covers this range's top end, so 1-5 minus 4-9 keeps 1-3.
            NewSemiGroupRange.Low = Low
            NewSemiGroupRange.High = OtherSetRange.Low - 1
        ElseIf Low >= OtherSetRange.Low And High > OtherSetRange.High Then
            ' The other range covers the bottom end, so 4-9 minus 1-5 keeps 6-9.
            NewSemiGroupRange.Low = OtherSetRange.High + 1
            NewSemiGroupRange.High = High
        ElseIf Low = OtherSetRange.Low And High = OtherSetRange.High Then
            'Exact Overlap
            Difference = Nothing
            ' An exact match would also pass the coverage test below; both cases yield Nothing.
            Exit Function
        ElseIf Low >= OtherSetRange.Low And High <= OtherSetRange.High Then
            'Complete Coverage
            Difference = Nothing
            Exit Function
        ElseIf Low < OtherSetRange.Low And High > OtherSetRange.High Then

            'Contains
            Throw New Exception("Loose set difference cannot return multiple sets")

        End If
        ' Only the two trimming branches reach here. When this range reaches past the other on
        ' both sides, the result would split in two, e.g. 1-9 minus 4-5 leaves 1-3 and 6-9, so
        ' that case throws instead.
        Difference = NewSemiGroupRange
    End Function

    Public Overrides Function ToString() As String
        ' Gives text such as 1-5.
        ToString = Low.ToString & "-" & High.ToString
    End Function

    Public Sub New()
    End Sub
    Public Sub New(ByVal TheLow As Long, ByVal TheHigh As Long)
        Low = TheLow
        High = TheHigh
    End Sub
End Class
''' <summary>
''' Holds a set of whole numbers as a list of SetRange pieces and combines two sets by sweeping both
''' lists together in DoOperation.
''' </summary>
Public Class ASet


    ''' <summary>
    ''' Chooses which membership test DoOperation applies to each stretch of numbers.
    ''' </summary>
    Private Enum SetOpsEnum
        Union = 1
        Intersection = 2
        Difference = 3
        Complement = 4
    End Enum
    ''' <summary>
    ''' The sweep reads these in index order, so it relies on them being sorted ascending and not
    ''' overlapping. Results come out in the same order, with touching pieces joined into one.
    ''' </summary>
    Public SetRanges As New ArrayList

    Public Sub New()
    End Sub

    Public Overridable Function Union(ByVal OtherSet As ASet) As ASet

        Return DoOperation(OtherSet, SetOpsEnum.Union)
    End Function

    Public Overridable Function Intersection(ByVal OtherSet As ASet) As ASet

        Return DoOperation(OtherSet, SetOpsEnum.Intersection)
    End Function

    Public Overridable Function Difference(ByVal OtherSet As ASet) As ASet
        Return DoOperation(OtherSet, SetOpsEnum.Difference)
    End Function
    Public Overridable Function Complement() As ASet
        Dim OtherSet As New ASet
        ' A single range at Long.MaxValue lets the sweep run over the full span, while the
        ' complement test itself looks only at whether a number lies in this set.
        OtherSet.SetRanges.Add(New SetRange(Long.MaxValue, Long.MaxValue))
        Return DoOperation(OtherSet, SetOpsEnum.Complement)
    End Function
    ''' <summary>
    ''' Walks both lists at once as alternating gap and range segments. HighSetOne and HighSetTwo
    ''' hold where each list's current segment ends, and InLowSetOne and InHighSetTwo say whether
    ''' that segment lies inside a range. Each pass takes the nearer end as TheHighLimit and tests
    ''' the stretch from TheLowLimit up to it with the operation's rule. A passing stretch is
    ''' appended to the result, or extends the last result piece when that piece ends just before
    ''' it.
    ''' </summary>
    Private Function DoOperation(ByVal OtherSet As ASet, ByVal TheOp As SetOpsEnum) As ASet
        ' An empty operand short-cuts the sweep. The result may then be Me or OtherSet itself, not
        ' a copy, so changing it changes that input.
        If OtherSet.SetRanges.Count = 0 Then
            Select Case TheOp
                Case SetOpsEnum.Union
                    DoOperation = Me
                    Exit Function
                Case SetOpsEnum.Intersection
                    DoOperation = OtherSet
                    Exit Function
                Case SetOpsEnum.Difference
                    DoOperation = Me
                    Exit Function
                Case SetOpsEnum.Complement
                    OtherSet.SetRanges.Add(New SetRange(0, 0))
            End Select
        ElseIf SetRanges.Count = 0 Then
            Select Case TheOp
                Case SetOpsEnum.Union
                    DoOperation = OtherSet
                    Exit Function
                Case SetOpsEnum.Intersection
                    DoOperation = Me
                    Exit Function
                Case SetOpsEnum.Difference
                    DoOperation = Me
                    Exit Function
                Case SetOpsEnum.Complement
                    DoOperation = Me
                    Exit Function
            End Select
        End If

        Dim TheLowLimit, TheHighLimit As Long
        Dim LowSetOne As Long = 0
        Dim HighSetOne As Long
        Dim LowSetTwo As Long = 0
        Dim HighSetTwo As Long
        Dim RangeSetOne As Integer = -1
        Dim RangeSetTwo As Integer = -1
        Dim RangeResult As New ASet
        Dim DoDifference As Boolean
        Dim InLowSetOne As Boolean
        Dim InHighSetTwo As Boolean

        ' Each list starts in the gap before its first range: a first range of 1-3 gives a gap
        ' ending at 0, and a range starting at 0 gives an empty gap ending at -1. The early
        ' returns above ensure index 0 exists here.
        HighSetOne = CType(SetRanges.Item(RangeSetOne + 1), SetRange).Low - 1
        HighSetTwo = CType(OtherSet.SetRanges.Item(RangeSetTwo + 1), SetRange).Low - 1

        TheLowLimit = 0
        Do
            ' Set one's segment ends first, so this stretch closes there. On a tie the Else branch
            ' advances set two, and the now-empty stretch for set one is skipped on the next pass.
            If HighSetTwo > HighSetOne Then
                TheHighLimit = HighSetOne
                'this is experemental, but i think i understand what's going on now.
                Select Case TheOp
                    Case SetOpsEnum.Union
                        DoDifference = InHighSetTwo Or InLowSetOne
                    Case SetOpsEnum.Intersection
                        DoDifference = InHighSetTwo And InLowSetOne
                    Case SetOpsEnum.Difference
                        ' This equals InLowSetOne And Not InHighSetTwo: in this set but not the
                        ' other.
                        DoDifference = InLowSetOne And (InLowSetOne Xor InHighSetTwo)
                    Case SetOpsEnum.Complement
                        DoDifference = Not InLowSetOne
                End Select
                ' TheHighLimit >= TheLowLimit drops empty stretches, such as the -1 gap before a
                ' range starting at 0 or the second end of a tie.
                If DoDifference = True And TheHighLimit >= TheLowLimit Then
                    If RangeResult.SetRanges.Count > 0 Then
                        If CType(RangeResult.SetRanges.Item(RangeResult.SetRanges.Count - 1), SetRange).High = TheLowLimit - 1 Then
                            CType(RangeResult.SetRanges.Item(RangeResult.SetRanges.Count - 1), SetRange).High = TheHighLimit
                        Else
                            RangeResult.SetRanges.Add(New SetRange(TheLowLimit, TheHighLimit))
                        End If
                    Else
                        RangeResult.SetRanges.Add(New SetRange(TheLowLimit, TheHighLimit))
                    End If
                End If
                TheLowLimit = TheHighLimit + 1
                ' While ranges remain, set one steps from a range into the gap before its next
                ' range, or from a gap into that range. Past its last range its segment becomes a
                ' gap to Long.MaxValue, and LowSetTwo is set to Long.MaxValue to mark set one
                ' finished.
                If RangeSetOne + 1 < SetRanges.Count Then
                    LowSetTwo = HighSetOne + 1
                    If InLowSetOne = True Then
                        TheLowLimit = TheHighLimit + 1
                        LowSetTwo = HighSetOne + 1
                        HighSetOne = CType(SetRanges.Item(RangeSetOne + 1), SetRange).Low - 1
                        InLowSetOne = False
                    Else
                        RangeSetOne += 1
                        HighSetOne = CType(SetRanges.Item(RangeSetOne), SetRange).High
                        InLowSetOne = True
                    End If
                Else
                    LowSetTwo = Long.MaxValue
                    HighSetOne = Long.MaxValue
                    InLowSetOne = False
                End If
            Else
                TheHighLimit = HighSetTwo
                'this is experemental, but i think i understand what's going on now.
                Select Case TheOp
                    Case SetOpsEnum.Union
                        DoDifference = InHighSetTwo Or InLowSetOne
                    Case SetOpsEnum.Intersection
                        DoDifference = InHighSetTwo And InLowSetOne
                    Case SetOpsEnum.Difference
                        DoDifference = InLowSetOne And (InLowSetOne Xor InHighSetTwo)
                    Case SetOpsEnum.Complement
                        DoDifference = Not InLowSetOne
                End Select
                If DoDifference = True And TheHighLimit >= TheLowLimit Then
                    If RangeResult.SetRanges.Count > 0 Then
                        If CType(RangeResult.SetRanges.Item(RangeResult.SetRanges.Count - 1), SetRange).High = TheLowLimit - 1 Then
                            CType(RangeResult.SetRanges.Item(RangeResult.SetRanges.Count - 1), SetRange).High = TheHighLimit
                        Else
                            RangeResult.SetRanges.Add(New SetRange(TheLowLimit, TheHighLimit))
                        End If
                    Else
                        RangeResult.SetRanges.Add(New SetRange(TheLowLimit, TheHighLimit))
                    End If
                End If
                TheLowLimit = TheHighLimit + 1
                ' Set two steps the same way. LowSetOne at Long.MaxValue marks set two finished,
                ' and the loop ends once both lists are marked.
                If RangeSetTwo + 1 < OtherSet.SetRanges.Count Then
                    LowSetOne = HighSetTwo + 1
                    If InHighSetTwo = True Then
                        HighSetTwo = CType(OtherSet.SetRanges.Item(RangeSetTwo + 1), SetRange).Low - 1
                        InHighSetTwo = False
                    Else
                        RangeSetTwo += 1
                        HighSetTwo = CType(OtherSet.SetRanges.Item(RangeSetTwo), SetRange).High
                        InHighSetTwo = True
                    End If
                Else
                    LowSetOne = Long.MaxValue
                    HighSetTwo = Long.MaxValue
                    InHighSetTwo = False
                End If
            End If
        Loop Until ((LowSetOne = Long.MaxValue And HighSetTwo = Long.MaxValue) And (LowSetTwo = Long.MaxValue And HighSetOne = Long.MaxValue))
        ' For example, union of 1-3 and 2-5 emits 1-1 while only set one holds, then extends it to
        ' 1-3 and 1-5 as later stretches touch it. Intersection of the same sets keeps only 2-3,
        ' and difference keeps only 1-1.
        DoOperation = RangeResult
    End Function


End Class
End Namespace
