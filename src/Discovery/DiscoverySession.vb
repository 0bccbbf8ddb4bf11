Namespace Discovery
Public Class DiscoverySession
    Public DiscoveryHost As String
    Public Quit As Boolean = False

    Private pWebResponse As Net.HttpWebResponse
    Private pResponseSuccess As Boolean
    Private pResponseFalure As Boolean
    Private ResponseDone As Boolean

    Public Sub New(ByVal DiscoveryHostName As String)
        DiscoveryHost = DiscoveryHostName
    End Sub
    Private Sub ResponseCallback(ByVal AsyncResult As IAsyncResult)
        Dim Request As Net.HttpWebRequest = CType(AsyncResult.AsyncState, Net.HttpWebRequest)
        Dim ReturnedResponse As Net.HttpWebResponse
        Try
            ReturnedResponse = Request.EndGetResponse(AsyncResult)
            'Without caring if this was the first thread to finish, we populate the object data so that it's available when the app wants it.
            System.Threading.Interlocked.Exchange(pWebResponse, ReturnedResponse)
            pResponseSuccess = True
        Catch ex As Exception
            'The only way that we'd come in to this catch would be if the app cancels
            'or if the request times out and the app then closes the stream.
            pResponseFalure = True
        Finally
            ResponseDone = True
        End Try
    End Sub
    Public Sub StartUp()
        Dim WebRequest As Net.HttpWebRequest = Nothing
        Dim WebResponse As Net.HttpWebResponse = Nothing
        Try
            'download the response to p2p com discovery services and cache it.
            'only the very first session collects discovery services, and just in case
            'out .proxy.xml file has been broken we can prevent the user from needing to add
            'fresh discovery hosts.

            Dim DiscoveryGet As String
            DiscoveryGet = DiscoveryHost & _
              "?client=" & URLencode(PG2Vendor) & "&version=" & URLencode(PG2Version) & "&net=gnutella2&get=1"

            Dim Hubs As String
            Dim DidOneHub As Boolean
            Dim ServiceSplit() As String
            Dim NewHub As ClassHubCacheEntree


            WebRequest = CType(Net.HttpWebRequest.Create(DiscoveryGet), Net.HttpWebRequest)
            WebRequest.Timeout = 20000

            WebRequest.BeginGetResponse(AddressOf ResponseCallback, WebRequest)

            Dim SessionStarted As DateTime = Now
            Do
                Threading.Thread.Sleep(250)
                Dim Result As Boolean = pResponseSuccess Or pResponseFalure
                Dim SessionRunTimeSpan As TimeSpan = Now.Subtract(SessionStarted)
                If Result = True Or SessionRunTimeSpan.TotalSeconds > 20 Or Quit = True Then
                    Exit Do
                End If
            Loop

            WebResponse = CType(pWebResponse, Net.HttpWebResponse)
            Dim HubStreamReader As New IO.StreamReader(WebResponse.GetResponseStream)
            DidOneHub = False
            Do
                Hubs = HubStreamReader.ReadLine
                If Hubs = Nothing Then
                    Exit Do
                End If
                ServiceSplit = Split(Hubs, "|")
                If UCase(ServiceSplit(0)) = "H" Then
                    'New H|acceptable gnutella2 server address:port|last seen in seconds (optional)>
                    NewHub = New ClassHubCacheEntree
                    NewHub.HostEndPoint = New Net.IPEndPoint(Net.IPAddress.Parse(Trim(Split(ServiceSplit(1), ":")(0))), Integer.Parse(Trim(Split(ServiceSplit(1), ":")(1))))
                    NewHub.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Discovery
                    NewHub.Origin.FromWhatDiscovery = DiscoveryHost

                    If ServiceSplit.Length > 2 Then
                        NewHub.LastSeen = Now.Subtract(New TimeSpan(0, 0, Integer.Parse(ServiceSplit(2))))
                    Else
                        NewHub.LastSeen = Now
                    End If
                    MessageService.AddNetCoreMessage(NetworkCore, ClassThreadMessageHandler.tMsgNetCore.AddHubToCache, NewHub)
                    resetNetCore.Set()
                    DidOneHub = True
                ElseIf UCase(ServiceSplit(0)) = "U" Then
                    _Module.DiscoveryService.AddService(ServiceSplit(1))
                End If
            Loop
            If DidOneHub = True Then
                _Module.DiscoveryService.SucceededDiscoverySession(DiscoveryHost)
            Else
                _Module.DiscoveryService.FailedDiscoverySession(DiscoveryHost)
            End If

        Catch ex As Exception
            _Module.DiscoveryService.FailedDiscoverySession(DiscoveryHost)
        Finally
            If WebResponse IsNot Nothing Then WebResponse.Close()
            ' A request still pending (no answer in 20 seconds, or Quit) is cancelled, which ends it
            ' through ResponseCallback; at Quit the thread does not wait for that.
            If WebRequest IsNot Nothing AndAlso Not ResponseDone Then WebRequest.Abort()
            Do
                Threading.Thread.Sleep(500)
            Loop Until ResponseDone = True Or Quit = True
            If pWebResponse IsNot Nothing AndAlso pWebResponse IsNot WebResponse Then pWebResponse.Close()
        End Try
    End Sub
    Private Function URLencode(ByVal EncodeString As String) As String
        'not perfect, just enough to work with currently known discovery servers
        'skips a character here and there.
        'equal signs and such do not work when directly converting them to a %00 hex values.

        Dim Tmp As String
        Dim TmpAsc As Integer
        Dim ReturnString As String = ""
        Dim x As Integer
        For x = 1 To Len(EncodeString)
            Tmp = Mid(EncodeString, x, 1)
            TmpAsc = Asc(Tmp)
            Select Case TmpAsc
                Case Asc("%") 'Now clearly "%" is not going to be nice even though it would probably mean what it's supposed to mean
                    ReturnString &= "%25"
                Case Asc("0") To Asc("9"), Asc("A") To Asc("Z"), Asc("a") To Asc("z"), Asc("-"), Asc("_"), Asc(".")
                    'catching multible characters
                    ReturnString &= Tmp
                Case Else
                    ReturnString &= "%" & Hex(Asc(Tmp))
            End Select
        Next
        Return ReturnString
    End Function
End Class
End Namespace
