' Runs one web-cache discovery request and keeps the local list of discovery services.
' ClassDiscoverySession sends a single asynchronous request to one discovery host and waits for it
' by polling. It turns each "H" line of the reply into a hub cache entry for the network core and
' each "U" line into a new-service message. It then reports success or failure back through
' MessageService. DiscoveryClass loads that service list from a versioned binary file, falls back
' to a fixed seed list, and rewrites the whole file after every change.
Imports System.Net
Imports System.Threading
Imports System.IO


Public Class ClassDiscoverySession
    ''' <summary>
    ''' Base address of the discovery service; StartUp appends the query string to it as is.
    ''' </summary>
    Public DiscoveryHost As String
    ''' <summary>
    ''' Set from another thread through DiscoveryClass.Quit; it only shortens the wait for the
    ''' reply, not the reading of it.
    ''' </summary>
    Public Quit As Boolean = False
    Private pWebResponse As System.Net.HttpWebResponse
    Private pResponseSuccess As Boolean
    Private pResponseFalure As Boolean
    ''' <summary>
    ''' Set in the callback's Finally block, so it becomes true whether EndGetResponse succeeds or
    ''' throws; StartUp's cleanup waits on it.
    ''' </summary>
    Private ResponseDone As Boolean
    Public Sub New(ByVal DiscoveryHostName As String)
        DiscoveryHost = DiscoveryHostName
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread and hands its result back only through the shared fields above.
    ''' </summary>
    Private Sub ResponseCallback(ByVal AsyncResult As System.IAsyncResult)
        Dim pRequest As HttpWebRequest = AsyncResult.AsyncState()
        Try
            Dim pResponse As HttpWebResponse = pRequest.EndGetResponse(AsyncResult)
            Interlocked.Exchange(pWebResponse, pResponse)
            Interlocked.Exchange(pResponseSuccess, True)
        Catch ex As Exception 'Timeout, err got null.
            Interlocked.Exchange(pResponseFalure, True)
        Finally
            Interlocked.Exchange(ResponseDone, True)
        End Try
    End Sub
    Public Sub StartUp()
        Dim pRequest As HttpWebRequest
        Dim pResponse As HttpWebResponse
        Try
            pRequest = WebRequest.Create(DiscoveryHost + "?client=" + URLencode(PG2Vendor & PG2Version) + "&net=gnutella2&get=1")
            pRequest.Timeout = 20000
            ' The request object is passed as the async state so the callback can call
            ' EndGetResponse on it.
            pRequest.BeginGetResponse(AddressOf ResponseCallback, pRequest)
            Dim StartTime As Date = Now
            Dim WaitForResonseCon As Boolean
            ' Polls every 250 ms and stops on a reply, on Quit, or after 20 s, matching the
            ' request timeout.
            Do
                Thread.Sleep(250)
                WaitForResonseCon = pResponseSuccess Or pResponseFalure
            Loop Until WaitForResonseCon Or Now.Subtract(StartTime).TotalSeconds > 20 Or Quit = True
            ' If the loop ended without a successful reply, pWebResponse is still Nothing, so the
            ' next line throws and the Catch reports a failed session.
            pResponse = pWebResponse
            Dim pReader As New StreamReader(pResponse.GetResponseStream)
            Dim HostFound As Boolean = False
            Do
                Dim pLine As String = pReader.ReadLine
                ' ReadLine returns Nothing at end of stream, which ends the loop.
                If pLine = Nothing Then Exit Do
                Dim Columns() As String = Split(pLine, "|")
                If UCase(Columns(0)) = "H" Then : Dim TempEntree As New ClassHubCacheEntree
                    TempEntree.HostEndPoint = New System.Net.IPEndPoint(Net.IPAddress.Parse(Trim(Split(Columns(1), ":")(0))), Trim(Split(Columns(1), ":")(1)))
                    TempEntree.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Discovery
                    TempEntree.Origin.FromWhatDiscovery = DiscoveryHost
                    If Columns.Length > 2 Then
                        TempEntree.LastSeen = Now.Subtract(New TimeSpan(0, 0, Integer.Parse(Columns(2))))
                    Else
                        TempEntree.LastSeen = Now
                    End If
                    MessageService.AddNetCoreMessage(NetworkCore, ClassThreadMessageHandler.tMsgNetCore.AddHubToCache, TempEntree)
                    ' Wakes the network core thread so it handles the queued hub entry.
                    resetNetCore.Set()
                    HostFound = True
                ElseIf UCase(Columns(0)) = "U" Then
                    ' A "U" line carries another discovery service address, which is queued as a
                    ' new service.
                    MessageService.AddDiscoveryMessage(DiscoveryService, ClassThreadMessageHandler.tMsgDiscovery.AddService, Columns(1))
                End If
            Loop
            ' The session counts as succeeded only if at least one hub line was parsed; a reply
            ' with only "U" lines reports failure.
            If HostFound = True Then : MessageService.AddDiscoveryMessage(DiscoveryService, ClassThreadMessageHandler.tMsgDiscovery.SucceededDiscoverySession, DiscoveryHost)
            Else : MessageService.AddDiscoveryMessage(DiscoveryService, ClassThreadMessageHandler.tMsgDiscovery.FailedDiscoverySession, DiscoveryHost)
            End If
        Catch ex As Exception
            MessageService.AddDiscoveryMessage(DiscoveryService, ClassThreadMessageHandler.tMsgDiscovery.FailedDiscoverySession, DiscoveryHost)
        Finally
            If pResponse IsNot Nothing Then pResponse.Close()
            ' Aborting makes a pending callback complete, so the wait below ends.
            If pRequest IsNot Nothing AndAlso ResponseDone = False Then pRequest.Abort()
            ' Blocks until the callback has finished, so it cannot set the shared fields after
            ' this method returns.
            Do
                Thread.Sleep(500)
            Loop Until ResponseDone = True
            ' Closes a response the callback stored after the local copy was taken, without
            ' closing the same object twice.
            If pWebResponse IsNot Nothing AndAlso pWebResponse IsNot pResponse Then pWebResponse.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Letters, digits, "-", "_" and "." pass through unchanged; every other character becomes "%"
    ''' plus the hex of its code. For example "AB 1" becomes "AB%201".
    ''' </summary>
    Private Function URLencode(ByVal EncodeString As String) As String
        Dim [CStr] As String
        Dim hexCStr As Integer
        Dim i As Integer
        For i = 1 To Len(EncodeString)
            [CStr] = Mid(EncodeString, i, 1)
            hexCStr = Asc([CStr])
            Select Case hexCStr
                Case 48 To 57, 65 To 90, 97 To 122, 45, 95, 46

                    URLencode = URLencode & [CStr]
                Case 37
                    URLencode = URLencode & "%25"
                Case Else
                    URLencode = URLencode & "%" & Hex(Asc([CStr]))

            End Select
        Next
        Return URLencode
    End Function
End Class

Public Class DiscoveryClass
    Public isDiscovering As Boolean = False
    Private UpdateGUI As Boolean = False
    ''' <summary>
    ''' Holds two status lines; both are set only in the constructor.
    ''' </summary>
    Private CurrentStatusText(1) As String
    Private DiscoverySession As ClassDiscoverySession
    Private DiscoverySessionThread As System.Threading.Thread
    Private TriedServices As ArrayList
    Private DiscFileStream As System.IO.FileStream
    Private DiscoveryEntries As New ArrayList
    ''' <summary>
    ''' Written as the first Int32 of Discovery.pg2. A file with any other value is discarded and
    ''' rebuilt from the seed list.
    ''' </summary>
    Private DiscoveryVersion As Integer = 6

    Public Sub New()
        ' The file layout is the version Int32 followed by records of host string, failures Int32
        ' and accesses Int32, read until end of stream.
        DiscFileStream = System.IO.File.Open(AppPath & "\Discovery.pg2", System.IO.FileMode.OpenOrCreate)
        Dim DiscReader As New System.IO.BinaryReader(DiscFileStream)
        If DiscFileStream.Length <> 0 Then
            If DiscReader.ReadInt32 <> DiscoveryVersion Then
                DiscReader.Close()
                DiscFileStream.Close()
                DiscReader = Nothing
                DiscFileStream = Nothing
                CleanDiscovery()
            Else
                Do Until DiscReader.BaseStream.Position = DiscReader.BaseStream.Length
                    Dim TempEntree As New DiscoveryEntreeClass
                    TempEntree.Host = DiscReader.ReadString
                    TempEntree.Failures = DiscReader.ReadInt32
                    TempEntree.Accesses = DiscReader.ReadInt32
                    DiscoveryEntries.Add(TempEntree)
                Loop
                DiscReader.Close()
                DiscFileStream.Close()
                DiscReader = Nothing
                DiscFileStream = Nothing
            End If
        Else
            DiscReader.Close()
            DiscFileStream.Close()
            DiscReader = Nothing
            DiscFileStream = Nothing
            CleanDiscovery()
        End If
        ' This also covers a file whose version matches but that holds no records.
        If DiscoveryEntries.Count = 0 Then CleanDiscovery()
        CurrentStatusText(0) = "Discovery Service Stading By"
        CurrentStatusText(1) = ""
    End Sub

    ''' <summary>
    ''' Only signals the current session; it has no effect when no session exists.
    ''' </summary>
    Public Sub Quit()
        If Not DiscoverySession Is Nothing Then DiscoverySession.Quit = True
    End Sub

    Private Sub AddService(ByVal HostName As String)
        ' Duplicate hosts are ignored, and nothing is written in that case.
        If FindDiscoveryEnreeIndex(HostName) <> -1 Then Exit Sub
        Dim TempEnreeClass As New DiscoveryEntreeClass
        TempEnreeClass.Host = HostName
        TempEnreeClass.Failures = 0
        TempEnreeClass.Accesses = 0
        DiscoveryEntries.Add(TempEnreeClass)
        SaveToDisk()
    End Sub
    Private Sub RemoveService(ByVal HostName As String)
        Try
            Dim Index As Integer = FindDiscoveryEnreeIndex(HostName)
            If Index <> -1 Then DiscoveryEntries.RemoveAt(Index)
        Catch
            Exit Sub
        End Try
        ' Saves even when the host was not found.
        SaveToDisk()
    End Sub
    ''' <summary>
    ''' Uses a linear, case-sensitive String.Equals match and returns the first index, or -1. It
    ''' searches DiscoveryEntries unless a list is supplied.
    ''' </summary>
    Private Function FindDiscoveryEnreeIndex(ByRef HostName As String, Optional ByVal DiscArrayList As ArrayList = Nothing) As Integer
        Dim ItemCollection As ArrayList
        If DiscArrayList Is Nothing Then ItemCollection = DiscoveryEntries Else ItemCollection = DiscArrayList
        For i = 0 To ItemCollection.Count - 1
            If CType(ItemCollection(i), DiscoveryEntreeClass).Host.Equals(HostName) Then Return i
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Replaces the whole list with the fixed seed hosts, each with zero counters, and persists it.
    ''' </summary>
    Private Sub CleanDiscovery()
        Dim HostNames() As String = {"http://g2cache.theg2.net/gwcache/lynnx.asp", "http://loot.alumnigroup.org/", "http://atomo64.webcindario.com/gwc/bazooka.php", "http://gwc.wodi.org/g2/bazooka.php", "http://g2.ml360.com/bazooka.php", "http://infi-netsolutions.net/lynn.asp", "http://inthelightmedia.com/g2/bazooka.php"}
        DiscoveryEntries = New ArrayList
        Dim i As Integer
        For i = 0 To HostNames.Length - 1
            Dim TempEntree As New DiscoveryEntreeClass
            TempEntree.Host = HostNames(i)
            DiscoveryEntries.Add(TempEntree)
        Next
        SaveToDisk()
    End Sub

    Private Sub SaveToDisk()
        ' FileMode.Create truncates the file, so the whole list is rewritten each time.
        Dim DiscWriter As New BinaryWriter(System.IO.File.Open(AppPath & "\Discovery.pg2", System.IO.FileMode.Create))
        DiscWriter.Write(DiscoveryVersion)
        Dim DiscEntree As DiscoveryEntreeClass
        For Each DiscEntree In DiscoveryEntries
            DiscWriter.Write(DiscEntree.Host)
            DiscWriter.Write(DiscEntree.Failures)
            DiscWriter.Write(DiscEntree.Accesses)
        Next
        DiscWriter.Close()
        DiscWriter = Nothing
    End Sub
End Class
