''' <summary>
''' Per-target message queue used by ClassMessageService. Each message is an integer code plus an
''' optional payload, held in two parallel FIFO queues. Both queues are only touched together under
''' one lock, so each code stays paired with the payload enqueued beside it. Consumers should check
''' isMessageWaiting before calling GetMessage, because dequeuing an empty Queue throws
''' InvalidOperationException.
''' </summary>
Public Class ClassThreadMessageHandler

    Private tMessage As New Queue
    Private tMessagePayload As New Queue

    ''' <summary>
    ''' Lock object, built in the constructor as "MsgServiceSync." followed by the caller's label.
    ''' </summary>
    Private MySync As String

    Public Enum tMsgUI
        ClearHubCacheList = 100
        AddToHubCacheList = 101
        RemoveFromHubCacheList = 102
        UpdateHubCacheList = 103
        LIBBegunHashing = 301
        LIBEndedHashing = 302
        LIBHashingInfo = 303
        LIBRequestedSchema = 304
        AddToConsole = 400
        Network_IsFirewalled = 600
        Network_IPAddress = 601
        Message = 700
        Quit = 999999
    End Enum

    Public Enum tMsgNetCore
        AddHubToCache = 3
        RemoveFromHubCache = 4
        UpdateHubCache = 5
        UDPSocketException = 300
        Quit = 999999
    End Enum

    Public Enum tMsgTransferService
        DownloadStart = 0
        ''' <summary>
        ''' Values run in sequence from 0: DownloadStart 0, DownloadURL 1, DownloadContinue 2,
        ''' DownloadInitList 3, DownloadCancel 4 and UploadInitList 5. Quit is therefore 6 here, not
        ''' the 999999 used by the other families.
        ''' </summary>
        DownloadURL = tMsgTransferService.DownloadStart + 1
        DownloadContinue = tMsgTransferService.DownloadURL + 1
        DownloadInitList = tMsgTransferService.DownloadContinue + 1
		DownloadCancel = tMsgTransferService.DownloadInitList + 1
		UploadInitList = tMsgTransferService.DownloadCancel + 1
		Quit = tMsgTransferService.UploadInitList + 1
	End Enum

	Public Enum tMsgSearchService
		BeginSearch = 1
		EndSearch = 2
		ContinueSearch = 3
		DownloadSearchItem = 4
	End Enum
	Public Enum tMsgUDPTransceiver
		SendPacket = 1
		Quit = 999999
	End Enum
	Public Enum tMsgG2ConService
		DisconnectFromNetwork = 104
	End Enum

    Public Sub AddMessage(ByRef MsgNumber As Integer, Optional ByRef MsgPayload As Object = Nothing)

        SyncLock MySync
            tMessage.Enqueue(MsgNumber)
            tMessagePayload.Enqueue(MsgPayload)
        End SyncLock
    End Sub
    Public Function GetMessage(Optional ByRef MsgPayload As Object = Nothing) As Integer
        SyncLock MySync
            ' The payload is dequeued first and the code second, which keeps the pairing set up in
            ' AddMessage.
            MsgPayload = tMessagePayload.Dequeue
            Return DirectCast(tMessage.Dequeue, Integer)
        End SyncLock
    End Function

    Public Function isMessageWaiting() As Boolean
        SyncLock MySync
            If tMessage.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End SyncLock
    End Function

    Public Sub New(ByVal SyncString As String)
        MySync = "MsgServiceSync." & SyncString
    End Sub

End Class
