' Works out whether this node can receive UDP by asking connected sessions to relay a ping to its
' local endpoint and counting the relays that return. UDPRelayCheck sends a round at most every 30
' seconds, for up to three rounds, while GotRelay counts replies only during a check. Five replies
' mark the node reachable, and three rounds without them mark it firewalled. ResetUDPRelay clears
' the state so that a check can start at once.
Namespace NetCore.Maintenance
    Public Class PingRelay
        Const Minimum As Integer = 5
        Const RetryCount As Integer = 3
        Const TimeoutMS As Integer = 30000
        Const RetryMS As Integer = 600000

        Public GotCount As Integer
        Public LastCheck As DateTime
        Public CurrentRetryCount As Integer

        Private IsChecking As Boolean
        Private DebugWrite As DebugWriteDel

        Public Sub New(ByVal TheDebugWrite As DebugWriteDel)
            DebugWrite = TheDebugWrite
        End Sub

        Public Sub UDPRelayCheck()
            If GotCount < Minimum And CurrentRetryCount < RetryCount Then
                If Now.Subtract(LastCheck).TotalMilliseconds > TimeoutMS Then
                    'Check to make sure we are not firewalled
                    IsChecking = True

                    'Request a ping relay from all connected hosts
                    Dim GetPacket As New ClassPacket("PI")
                    Dim UDPGetPacket As New ClassPacket("UDP")
                    GetPacket.ChildPackets.Add(UDPGetPacket)
                    UDPGetPacket.Parent = GetPacket
                    UDPGetPacket.AddPayloadIPEndPoint(NetworkCore.LocalIPEndPoint)
                    GetPacket.SetUpHeader()

                    Dim Sent As Boolean
                    For Each Connection As ClassConnectionSession In G2ConnectionService.GetConnectedSessions()
                        Connection.SendPacket(GetPacket)
                        DebugWrite.Invoke(Connection.pHost.Address.ToString & ".Maint", "Sending UDP Relay PI #" & CurrentRetryCount)
                        Sent = True
                    Next

                    LastCheck = Now
                    ' With no connected sessions nothing is sent, so the round uses no retry and
                    ' is tried again after another 30 seconds.
                    If Sent Then
                        ' GotCount restarts with each round, so only replies that arrive after the
                        ' latest send are counted.
                        GotCount = 0
                        CurrentRetryCount += 1
                    End If
                End If
            End If

            If GotCount < Minimum And CurrentRetryCount >= RetryCount And Now.Subtract(LastCheck).TotalMilliseconds > TimeoutMS Then
                DebugWrite.Invoke("ConMaintenance", "PING RELAY Failure, Firewalled")
                NetworkCore.CanGetUDP = False
                IsChecking = False
                CurrentRetryCount = 0
                ' LastCheck is set 570 seconds ahead, so the 30-second test above passes only
                ' about 600 seconds from now, when a new cycle of three rounds can begin.
                LastCheck = Now.AddMilliseconds(RetryMS).Subtract(TimeSpan.FromMilliseconds(TimeoutMS))
            ElseIf GotCount >= Minimum Then
                DebugWrite.Invoke("ConMaintenance", "PING RELAY Success, Not-Firewalled")
                NetworkCore.CanGetUDP = True
                IsChecking = False
                GotCount = 0
                CurrentRetryCount = 0
                LastCheck = Now.AddMilliseconds(RetryMS).Subtract(TimeSpan.FromMilliseconds(TimeoutMS))
            End If
        End Sub

        Public Sub ResetUDPRelay()
            NetworkCore.CanGetUDP = False
            CurrentRetryCount = 0
            ' Backdating LastCheck by 30 seconds means the next UDPRelayCheck can send straight
            ' away.
            LastCheck = Now.Subtract(TimeSpan.FromMilliseconds(TimeoutMS))
            IsChecking = False
            GotCount = 0

            DebugWrite.Invoke("ConMaintenance", "PING RELAY Reset")
        End Sub

        Public Sub GotRelay()
            ' Relays that arrive outside a check are not counted, so they cannot mark the node
            ' reachable.
            If IsChecking Then
                DebugWrite.Invoke("ConMaintenance", "Got PING RELAY")
                GotCount += 1
            Else
                DebugWrite.Invoke("ConMaintenance", "Got PING RELAY, but not checking. Discarding.")
            End If
        End Sub

        Public Delegate Sub DebugWriteDel(ByVal Section As String, ByVal Text As String)
    End Class
End Namespace
