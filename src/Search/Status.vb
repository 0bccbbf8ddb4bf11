' Builds the one-line status text for a single search from that search's state, its leaf and hub
' counts, the IsFWSearch flag and BestReliabilityRate. The public fields are read here but set
' from outside this class. Update tells a registered dispatcher that item 0 changed and stamps
' LastUpdateMS, and the text can then be read back through GetItemAt. The search service registers
' this object with a status dispatcher when it starts a search.
Imports System.Threading.Timer
Imports DalbeBex.Controls.Dispatchers

Namespace Search

    Public Class Status
        Implements IDispatchable

        Private MyDispatcher As Dispatcher
        Private MySearch As ClassSearch
        ''' <summary>
        ''' Millisecond timestamp of the last Register or Update call, taken from the timing helper.
        ''' </summary>
        Public LastUpdateMS As Integer
        Public BestReliabilityRate As Single
        Public IsFWSearch As Boolean

        Public Sub New(ByVal TheSearch As ClassSearch)
            Me.MySearch = TheSearch
        End Sub

        Public Function GetItemAt(ByVal Index As Integer) As Object Implements IDispatchable.GetItemAt
            ' Only index 0 is valid, since GetItemCount returns 1.
            If Index <> 0 Then Return Nothing

            Select Case Me.MySearch.MySearchState
                Case ClassSearch.SearchStates.Stopped
                    Return "Search Stopped. Tap here to _Search More_."

                Case ClassSearch.SearchStates.Searching
                    If IsFWSearch Then
                        ' A rate of exactly 0 is shown as ??% instead of a formatted percentage.
                        If Me.BestReliabilityRate = 0 Then
                            Return "Searching " & CStr(Me.MySearch.MySearchedLeafs) & " users. (_Reliability_: ??%)"
                        Else
                            Return "Searching " & CStr(Me.MySearch.MySearchedLeafs) & " users. (_Reliability_: " & Util.Util.FriendlyPercent(Me.BestReliabilityRate) & ")"
                        End If
                    Else
                        ' When IsFWSearch is False, the text shows the hub count instead of the
                        ' reliability rate.
                        Return "Searching " & CStr(Me.MySearch.MySearchedLeafs) & " users. (" & CStr(Me.MySearch.MySearchedHubs) & " Hubs)"
                    End If

                Case ClassSearch.SearchStates.Hunting
                    Return "Establishing reliable link. (_Reliability_: " & Util.Util.FriendlyPercent(Me.BestReliabilityRate) & ")"

                Case ClassSearch.SearchStates.Connecting
                    ' While connecting, the text depends first on whether the network connection
                    ' is up at all, then on IsFWSearch.
                    If G2ConnectionService.IsConnected Then
                        If IsFWSearch Then
                            Return "Establishing reliable link. (Connecting)"
                        Else
                            Return "Connecting to network..."
                        End If
                    Else
                        Return "To begin, please _connect_."
                    End If

                Case Else
                    Return Nothing
            End Select
        End Function

        Public Function GetItemCount() As Integer Implements IDispatchable.GetItemCount
            Return 1
        End Function

        Public Sub Register(ByVal TheDispatcher As DalbeBex.Controls.Dispatchers.Dispatcher) Implements IDispatchable.Register
            Me.MyDispatcher = TheDispatcher
            ' Pushes the current text to the new dispatcher at once.
            Me.Update()
            Me.LastUpdateMS = Util.Timing.Timing.NowMS
        End Sub

        Public Sub UnRegister() Implements IDispatchable.UnRegister
            Me.MyDispatcher = Nothing
        End Sub

        Public Sub Update()
            ' Without a registered dispatcher, Update only refreshes the timestamp.
            If Not Me.MyDispatcher Is Nothing Then
                MyDispatcher.ItemChanged(0)
            End If
            Me.LastUpdateMS = Util.Timing.Timing.NowMS
        End Sub

    End Class

End Namespace
