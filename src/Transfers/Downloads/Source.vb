' Holds what is known about one remote peer or web location offering a download, and decides when
' a failed attempt may be retried. Assigning State to Timeout, Busy or NoNeededParts first stamps
' the time of that failure, and for non-WWW sources also counts timeouts. ShouldRetry later
' compares that stamp with the matching interval set in the constructor, and can itself move a
' source to Dead. Each source owns a SourceSpeed, created at construction, that sizes the parts
' requested from it.
Imports t = System.Threading
Imports _Module.DebugService
Imports DalbeBex.DataStructures
Imports DalbeBex.Util
Namespace Transfers.Downloads

    Public Class Source

        'a series of item to track how often to retry the source per source state
        Private TimeoutRetryInterval As TimeSpan
        Private WWWTimeoutRetryInterval As TimeSpan
        Private TimeoutRetryCount As Integer
        Private BusyRetryInterval As TimeSpan
        Private NoPartsRetryInterval As TimeSpan

        Public AvailParts As Sets.ASet
        Public DownloadCon As DownloadConnection
        Public MyIPEndPoint As Net.IPEndPoint
        Public MyHostName As String
        Public MyURL As String
        Public MyTHEXURL As String
        Public TriedTHEX As Boolean
        Public MySpeed As SourceSpeed

        Public IsFirewalled As Boolean
        Public IsWWW As Boolean

        Public MyGUID As Guid

        Public NeighboringHubs As ArrayList
        Public Property MyLastContact() As DateTime
            Get
                Return MyLastContactProp
            End Get
            Set(ByVal Value As DateTime)
                MyLastContactProp = Value

            End Set
        End Property

        Private MyLastContactProp As DateTime

        Private TimeoutLast As Date
        Private TimeoutCount As Integer
        Private BusyLast As Date
        Private NoPartsLast As Date
        ''' <summary>
        ''' Backs State; besides the property setter, only ShouldRetry writes it, to mark a source
        ''' Dead.
        ''' </summary>
        Private MyState As SourceStatesEnum
        Public Property State() As SourceStatesEnum
            Get
                Return MyState
            End Get
            Set(ByVal Value As SourceStatesEnum)
                ' The failure time is recorded before MyState changes. Every assignment of Timeout
                ' counts again, even when the state is already Timeout.
                Select Case Value
                    Case SourceStatesEnum.Timeout
                        Timeout()
                    Case SourceStatesEnum.Busy
                        Busy()
                    Case SourceStatesEnum.NoNeededParts
                        NoNeedeParts()
                End Select
                MyState = Value
            End Set
        End Property


        ''' <summary>
        ''' Only Timeout, Busy and NoNeededParts can yield True; any other state returns False.
        ''' </summary>
        Public Function ShouldRetry() As Boolean
            Select Case State
                Case SourceStatesEnum.Timeout
                    'check most of this for WWW sources later cause we want to retry in a more 
                    '   liberal basis since there will probably be just one source
                    If IsWWW Then
                        If TimeoutLast.Add(WWWTimeoutRetryInterval) <= Now Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                    'check for already timed out
                    If TimeoutCount <= TimeoutRetryCount Then
                        If TimeoutLast.Add(TimeoutRetryInterval) <= Now Then Return True
                    End If
                    'check for too many timeouts
                    If TimeoutCount > TimeoutRetryCount Then
                        ' Sets the field rather than the State property, so no failure time is
                        ' stamped and no timeout is counted.
                        MyState = SourceStatesEnum.Dead
                        Return False
                    End If
                    Return False
                Case SourceStatesEnum.Busy
                    If BusyLast.Add(BusyRetryInterval) <= Now Then Return True
                    Return False
                Case SourceStatesEnum.NoNeededParts
                    If NoPartsLast.Add(NoPartsRetryInterval) <= Now Then Return True
                    Return False
            End Select
            Return False
        End Function


        Private Sub Timeout()
            If IsWWW Then
                TimeoutLast = Now
            Else
                'only add for non www's
                TimeoutCount += 1
                TimeoutLast = Now
            End If
        End Sub

        Private Sub Busy()
            BusyLast = Now
        End Sub

        Private Sub NoNeedeParts()
            NoPartsLast = Now
        End Sub

#Region "PartQueue"


        Public Delegate Sub UpdateAltSourceDelegate(ByVal TheSource As Source)
        Private UpdateAltSource As UpdateAltSourceDelegate
#End Region

        ''' <summary>
        ''' A WWW source is retried after 10 seconds; any other after a minute, at most three times
        ''' for timeouts.
        ''' </summary>
        Public Sub New(ByVal TheUpdateAltSource As UpdateAltSourceDelegate, ByVal TheLastContact As DateTime)
            UpdateAltSource = TheUpdateAltSource
            MyLastContact = TheLastContact
            MySpeed = New SourceSpeed
            TimeoutRetryInterval = TimeSpan.FromMinutes(1)
            WWWTimeoutRetryInterval = TimeSpan.FromSeconds(10)
            TimeoutRetryCount = 3
            ' Busy and no-needed-parts sources also wait one minute, but neither is limited in how
            ' often it is retried.
            BusyRetryInterval = TimeSpan.FromMinutes(1)
            NoPartsRetryInterval = TimeSpan.FromMinutes(1)
        End Sub

    End Class

End Namespace
