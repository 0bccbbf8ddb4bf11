''' <summary>
''' Routes messages between threads by giving each registered object its own
''' ClassThreadMessageHandler queue, stored in a Hashtable keyed by that object. Producers call an
''' Add method naming the target object. The target then polls isMessageWaiting and calls the
''' matching Get method to pull the code and payload back out. Every enum family shares the same
''' per-object queue, so codes are stored as plain integers and the getter's return type only
''' decides how the integer is read. An object must be registered before anything reads its queue.
''' </summary>
Public Class ClassMessageService

    ''' <summary>
    ''' Keys are the registered objects themselves, matched by Equals and GetHashCode, and values
    ''' are their handlers; indexing with an unregistered object yields Nothing.
    ''' </summary>
    Private RegisteredServices As New Hashtable

    Public Sub RegisterService(ByVal ServicableObject As Object)
        ' Hashtable.Add throws ArgumentException if the object is already registered; the new
        ' handler is labelled with the object's runtime type name.
        RegisteredServices.Add(ServicableObject, New ClassThreadMessageHandler(ServicableObject.GetType.ToString))
    End Sub

    Public Sub UnRegisterService(ByVal ServicableObject As Object)
        ' Removing an unknown object does nothing; any messages still queued for a removed object
        ' can no longer be reached through this service.
        RegisteredServices.Remove(ServicableObject)
    End Sub

#Region "UI Thread Messages"
	Public Sub AddUIMessage(ByVal ServicableObject As Object, ByVal MsgNumber As ClassThreadMessageHandler.tMsgUI, Optional ByVal MsgPayload As Object = Nothing)
        ' Both guards let producers post to a target that is Nothing or not registered without an
        ' exception; the message is then silently discarded.
        If Not ServicableObject Is Nothing Then
            If Not RegisteredServices(ServicableObject) Is Nothing Then
                CType(RegisteredServices(ServicableObject), ClassThreadMessageHandler).AddMessage(MsgNumber, MsgPayload)
            End If
        End If
	End Sub

	Public Function GetUIMessage(ByVal ServicableObject As Object, Optional ByRef MsgPayload As Object = Nothing) As ClassThreadMessageHandler.tMsgUI
		' No registration check here: the object must be registered and should already have seen
		' isMessageWaiting return True, because the handler dequeues unconditionally.
		Return CType(RegisteredServices(ServicableObject), ClassThreadMessageHandler).GetMessage(MsgPayload)
    End Function
#End Region

#Region "Network Core Thread Messages"
	Public Sub AddNetCoreMessage(ByVal ServicableObject As Object, ByVal MsgNumber As ClassThreadMessageHandler.tMsgNetCore, Optional ByVal MsgPayload As Object = Nothing)
		' Unlike the other Add methods this one has no guards, so the target must be non-Nothing
		' and registered.
		CType(RegisteredServices(ServicableObject), ClassThreadMessageHandler).AddMessage(MsgNumber, MsgPayload)
	End Sub
	Public Function GetNetCoreMessage(ByVal ServicableObject As Object, Optional ByRef MsgPayload As Object = Nothing) As ClassThreadMessageHandler.tMsgNetCore
		Return CType(RegisteredServices(ServicableObject), ClassThreadMessageHandler).GetMessage(MsgPayload)
	End Function
#End Region

#Region "Transfer Service Thread Messages"
	Public Sub AddTransferService(ByVal ServicableObject As Object, ByVal MsgNumber As ClassThreadMessageHandler.tMsgTransferService, Optional ByVal MsgPayload As Object = Nothing)
		If Not ServicableObject Is Nothing Then
			If Not RegisteredServices(ServicableObject) Is Nothing Then
				CType(RegisteredServices(ServicableObject), ClassThreadMessageHandler).AddMessage(MsgNumber, MsgPayload)
			End If
		End If
	End Sub
	Public Function GetTransferServiceMessage(ByVal ServicableObject As Object, Optional ByRef MsgPayload As Object = Nothing) As ClassThreadMessageHandler.tMsgTransferService
		Return CType(RegisteredServices(ServicableObject), ClassThreadMessageHandler).GetMessage(MsgPayload)
	End Function
#End Region

#Region "UDP Transmitter Thread Messages"
	''' <summary>
	''' The payload parameter is typed ClassUTPayload here, while the matching getter hands it back
	''' as Object.
	''' </summary>
	Public Sub AddUDPTransceiverMessage(ByVal ServicableObject As Object, ByVal MsgNumber As ClassThreadMessageHandler.tMsgUDPTransceiver, Optional ByVal MsgPayload As ClassUTPayload = Nothing)
		If Not ServicableObject Is Nothing Then
			If Not RegisteredServices(ServicableObject) Is Nothing Then
				CType(RegisteredServices(ServicableObject), ClassThreadMessageHandler).AddMessage(MsgNumber, MsgPayload)
			End If
		End If
	End Sub
	Public Function GetUDPTransceiverMessage(ByVal ServicableObject As Object, Optional ByRef MsgPayload As Object = Nothing) As ClassThreadMessageHandler.tMsgUDPTransceiver
		Return CType(RegisteredServices(ServicableObject), ClassThreadMessageHandler).GetMessage(MsgPayload)
	End Function
#End Region

	Public Sub AddG2ConnectionServiceMessage(ByVal ServicableObject As Object, ByVal MsgNumber As ClassThreadMessageHandler.tMsgG2ConService, Optional ByVal MsgPayload As Object = Nothing)
		If Not ServicableObject Is Nothing Then
			If Not RegisteredServices(ServicableObject) Is Nothing Then
				CType(RegisteredServices(ServicableObject), ClassThreadMessageHandler).AddMessage(MsgNumber, MsgPayload)
			End If
		End If
	End Sub
	Public Function GetG2ConnectionServiceMessage(ByVal ServicableObject As Object, Optional ByRef MsgPayload As Object = Nothing) As ClassThreadMessageHandler.tMsgG2ConService
		Return CType(RegisteredServices(ServicableObject), ClassThreadMessageHandler).GetMessage(MsgPayload)
	End Function

	Public Sub AddSearchServiceMessage(ByVal ServicableObject As Object, ByVal MsgNumber As ClassThreadMessageHandler.tMsgSearchService, Optional ByVal MsgPayload As Object = Nothing)
		If Not ServicableObject Is Nothing Then
			If Not RegisteredServices(ServicableObject) Is Nothing Then
				CType(RegisteredServices(ServicableObject), ClassThreadMessageHandler).AddMessage(MsgNumber, MsgPayload)
			End If
		End If
	End Sub
	Public Function GetSearchServiceMessage(ByVal ServicableObject As Object, Optional ByRef MsgPayload As Object = Nothing) As ClassThreadMessageHandler.tMsgSearchService
		Return CType(RegisteredServices(ServicableObject), ClassThreadMessageHandler).GetMessage(MsgPayload)
	End Function

	Public Function isMessageWaiting(ByVal ServicableObject As Object) As Boolean
		' Same precondition as the getters: for an unregistered object the lookup returns Nothing
		' and the call fails.
		Return CType(RegisteredServices(ServicableObject), ClassThreadMessageHandler).isMessageWaiting()
	End Function

	Public Function isRegistered(ByVal ServicableObject As Object) As Boolean
		' This is the one member that reports registration without touching a handler, so it can
		' be checked before posting or polling.
		Return RegisteredServices.Contains(ServicableObject)
	End Function

End Class
