Namespace Transfers
Public Class Range

    Public Low As Int64 = -1
    Public High As Int64 = -1
    Public IsMultiple As Boolean = False

    Public Sub New(ByVal Input As String)
        'Do we support MULTIPLE ranges? NOT in this lifetime are we starting another download to take advantage of more sources
        'return a range object, for now, with the upper range... and throw an exception if there are no ranges... use multiple
        'ranges to get the most recent big chunk(s) of data, if possible :D

        Input = Input.Trim

        ' Drops the six-character "bytes=" prefix without checking it. Input shorter than six
        ' characters throws.
        Input = Input.Substring(6)

        Dim Ranges() As String = Input.Split(",")

        If Ranges.Length = 0 Then Throw New ApplicationException("0 Ranges")
        ' Only the first range is parsed. IsMultiple records that others were ignored.
        If Ranges.Length > 1 Then IsMultiple = True

        ' For the suffix form "-500", High holds the length 500 and Low stays -1. ToString writes
        ' it back as "bytes=-500".
        If Ranges(0).StartsWith("-") Then 'The positive & negative cases are reversed because we are using positive numbers that are not really transferred ;-)
            High = Int64.Parse(Ranges(0).Substring(1))
        Else

            ' "100-199" gives Low 100, High 199. "100-" leaves High at -1.
            Dim CurrentRange() As String = Ranges(0).Split("-")
            Low = Int64.Parse(CurrentRange(0))

            If CurrentRange.Length = 2 Then
                If CurrentRange(1) <> "" Then High = Int64.Parse(CurrentRange(1))
            End If

        End If


    End Sub

    Public Sub New(ByVal TheLow As Int64, ByVal TheHigh As Int64)
        Low = TheLow
        High = TheHigh
    End Sub

    Public Overrides Function ToString() As String
        ' -1 marks a missing end. Both missing gives an empty string.
        If High <> -1 And Low <> -1 Then
            Return "bytes=" & Low.ToString & "-" & High.ToString
        ElseIf High = -1 And Low <> -1 Then
            Return "bytes=" & Low.ToString & "-"
        ElseIf Low = -1 And High <> -1 Then
            Return "bytes=-" & High.ToString
        Else
            Return ""
        End If
    End Function

End Class
End Namespace
