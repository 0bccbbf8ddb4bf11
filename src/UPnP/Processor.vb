' Drives a native UPNP.dll that finds gateway devices and maps one TCP and one UDP port on each of
' them. Callbacks, handed to the base class as MyModule, holds the handlers that turn discovery,
' removal, address and mapping results into Device objects, changes to the sorted Devices list,
' and signals on two AutoResetEvents. Processor reacts to Devices' events: a new device starts a
' remap plus an external-address query on a separate thread, and an update with a known address is
' raised again as ExternalIPUPdated. Each native add or delete call is followed by a wait on its
' event, with a 5-second timer that sets the events if no answer arrives.
Option Explicit On
Option Strict On
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Text
Namespace UPnP
Public Class Processor
	Inherits Callback.Processor

	Public Event ExternalIPUPdated(ByVal TheExternalIP As String)
	Public Event MappingUpdated()

	'Expected version of UPNP.DLL is deteremined here.
	Private Const DLLVersion As Integer = 2

	''' <summary>
	''' Any exception from the native call, such as the library failing to load, also yields False.
	''' </summary>
	Public Shared Function IsDLLGood() As Boolean
		Try
			If Version() <> DLLVersion Then
				IsDLLGood = False
			Else
				IsDLLGood = True
			End If
		Catch ex As Exception
			IsDLLGood = False
		End Try
	End Function

	Private UPNPThread As New Thread(AddressOf UPNPThreadEntry)
	Private MyCallbacks As New Callbacks(Me)
	''' <summary>
	''' -1 means no port is mapped. ReMapPort ignores a new port of -1 and deletes nothing while the
	''' current port is -1.
	''' </summary>
	Private MyPort As Integer = -1
	Private EventTimer As Threading.Timer

	Public Sub New()
		MyBase.New()
		MyModule = MyCallbacks
		' The native StartUPNP call runs on UPNPThread, not on the constructing thread.
		UPNPThread.Start()
	End Sub

	''' <summary>
	''' WithEvents lets the Handles clauses below bind the three Devices events.
	''' </summary>
	Public WithEvents MyDevices As New Devices()

	<DllImport("UPNP.dll", EntryPoint:="Version")> _
	Private Shared Function Version() As Integer
	End Function

	<DllImport("UPNP.dll", EntryPoint:="ReadCallback")> _
		Private Shared Sub ReadCallback(ByVal Name As StringBuilder, ByRef Params As IntPtr, ByRef ParamTypes As IntPtr, ByRef ParamCount As Integer)
	End Sub

	<DllImport("UPNP.dll", EntryPoint:="StartUPNP")> _
		Private Shared Sub StartUPNP()
	End Sub

	<DllImport("UPNP.dll", EntryPoint:="StopUPNP")> _
		Private Shared Sub StopUPNP()
	End Sub

	<DllImport("UPNP.dll", EntryPoint:="ExitCallback")> _
		Private Shared Sub ExitCallback()
	End Sub

	<DllImport("UPNP.dll", EntryPoint:="MarshalInit")> _
		Private Shared Sub MarshalInit()
	End Sub

	<DllImport("UPNP.dll", EntryPoint:="AddPortMapping")> _
		Private Shared Sub AddPortMapping(ByVal pUPnPService As IntPtr, ByVal Port As UInt16, ByVal Protocol As String, ByVal wcLocalClient As String, ByVal Description As String)
	End Sub

	<DllImport("UPNP.dll", EntryPoint:="DeletePortMapping")> _
		Private Shared Sub DeletePortMapping(ByVal pUPnPService As IntPtr, ByVal Port As UInt16, ByVal wcProtocol As String)
	End Sub

	<DllImport("UPNP.dll", EntryPoint:="GetExternalIPAddress")> _
	Private Shared Sub GetExternalIPAddress(ByVal pUPnPService As IntPtr)
	End Sub

	Public Sub UPNPThreadEntry()
		StartUPNP()
	End Sub

	Public Overrides Sub ExitCallback_n()
		ExitCallback()
	End Sub

	Public Overrides Sub MarshalInit_n()
		MarshalInit()
	End Sub

	Public Overrides Sub ReadCallback_n(ByVal Name As StringBuilder, ByRef Params As IntPtr, ByRef ParamTypes As IntPtr, ByRef ParamCount As Integer)
		ReadCallback(Name, Params, ParamTypes, ParamCount)
	End Sub

	Private Sub MyDevices_DeviceAdded(ByVal TheDevice As Device) Handles MyDevices.DeviceAdded

		' Maps the current port on every known device, not only the new one. With an unchanged
		' port the delete step is skipped and the adds are repeated. This runs on the callback
		' thread, which alone delivers the answers ReMapPort waits for, so the mapping runs on a
		' thread of its own.
		Dim MapThread As New Thread(Sub()
										ReMapPort(MyPort)
										GetExternalIPAddress(TheDevice.ServicePtr)
										RaiseEvent MappingUpdated()
									End Sub)
		MapThread.IsBackground = True
		MapThread.Start()

    End Sub

	''' <summary>
	''' Only listeners are told. No mappings are deleted for the removed device.
	''' </summary>
	Private Sub MyDevices_DeviceRemoved(ByVal TheDevice As Device) Handles MyDevices.DeviceRemoved

		RaiseEvent MappingUpdated()

    End Sub

	Private Sub MyDevices_DeviceUpdated(ByVal TheDevice As Device) Handles MyDevices.DeviceUpdated

		' ExternalIP starts as Unknown, so updates that arrive before an address is known are not
		' passed on. Once an address is known, any later property change raises it again.
		If TheDevice.ExternalIP <> Device.Unknown Then
			RaiseEvent ExternalIPUPdated(TheDevice.ExternalIP)
		End If

    End Sub

	''' <summary>
	''' For each device, this deletes the old TCP and UDP mappings when the port really changes,
	''' then adds both new ones. Each call waits for its callback or the 5-second timer. It locks
	''' the same object that Devices locks internally, so additions and removals wait until
	''' remapping ends.
	''' </summary>
	Private Sub ReMapPort(ByVal TheNewPort As Integer)


		If TheNewPort = -1 Then
			Exit Sub
		End If

		SyncLock MyDevices
			Dim MyDevice As Device
			For I As Integer = 0 To MyDevices.Count - 1
				MyDevice = MyDevices.Item(I)

				' Not applies to each comparison. Moving from 6346 to 6347 deletes 6346 first;
				' remapping 6346 to 6346 only repeats the adds.
				If Not TheNewPort = MyPort And Not MyPort = -1 Then
					' A timer that already fired sets both events, so each event is reset before
					' its call; otherwise a stale signal would end the wait at once.
					MyCallbacks.PortMappingDeletedEvent.Reset()
					DeletePortMapping(MyDevice.ServicePtr, CType(MyPort, UInt16), "TCP")
					RunEventTimer()
					MyCallbacks.PortMappingDeletedEvent.WaitOne()
					' The timer is disposed after the wait so that it cannot fire during a later
					' call. If it already fired, the Reset before the next call clears what it
					' set.
					EventTimer.Dispose()
					MyCallbacks.PortMappingDeletedEvent.Reset()
					DeletePortMapping(MyDevice.ServicePtr, CType(MyPort, UInt16), "UDP")
					RunEventTimer()
					MyCallbacks.PortMappingDeletedEvent.WaitOne()
					EventTimer.Dispose()
				End If
				MyCallbacks.PortMappingAddedEvent.Reset()
				' The port must fit 0 to 65535, or CType throws OverflowException.
				AddPortMapping(MyDevice.ServicePtr, CType(TheNewPort, UInt16), "TCP", MyDevice.InterfaceToHost, "DalbeBex Pro")
				RunEventTimer()
				MyCallbacks.PortMappingAddedEvent.WaitOne()
				EventTimer.Dispose()
				MyCallbacks.PortMappingAddedEvent.Reset()
				AddPortMapping(MyDevice.ServicePtr, CType(TheNewPort, UInt16), "UDP", MyDevice.InterfaceToHost, "DalbeBex Pro")
				RunEventTimer()
				MyCallbacks.PortMappingAddedEvent.WaitOne()
				EventTimer.Dispose()

			Next

			' MyPort changes only after every device is done, so the test above compares against
			' the old port on every pass.
			MyPort = TheNewPort
		End SyncLock
	End Sub

    Public Sub SetPort(ByVal ThePort As Integer)

		ReMapPort(ThePort)

    End Sub

	''' <summary>
	''' Deletes the current port's TCP and UDP mappings on every device, each with the same wait and
	''' timeout, before stopping the native library.
	''' </summary>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		'Remove added ports
		SyncLock MyDevices
			Dim MyDevice As Device
			If Not MyPort = -1 And MyDevices.Count > 0 Then

				For I As Integer = 0 To MyDevices.Count - 1
					MyDevice = MyDevices.Item(I)

					MyCallbacks.PortMappingDeletedEvent.Reset()
					DeletePortMapping(MyDevice.ServicePtr, CType(MyPort, UInt16), "TCP")
					RunEventTimer()
					MyCallbacks.PortMappingDeletedEvent.WaitOne()
					EventTimer.Dispose()
					MyCallbacks.PortMappingDeletedEvent.Reset()
					DeletePortMapping(MyDevice.ServicePtr, CType(MyPort, UInt16), "UDP")
					RunEventTimer()
					MyCallbacks.PortMappingDeletedEvent.WaitOne()
					EventTimer.Dispose()
				Next

			End If

		End SyncLock

		StopUPNP()
		' The callback reader ends last, after it has delivered the deletions' answers.
		MyBase.Dispose(disposing)

	End Sub

	''' <summary>
	''' This is a one-shot timer (period -1) due in 5000 ms. Each call replaces the field, which is
	''' why every wait disposes it straight after.
	''' </summary>
	Private Sub RunEventTimer()
		EventTimer = New Threading.Timer(AddressOf SetEventsTimer, Nothing, 5000, -1)
	End Sub

	''' <summary>
	''' Both events are set whichever call is pending, so any wait ends after about 5 seconds even
	''' without an answer.
	''' </summary>
	Private Sub SetEventsTimer(ByVal state As Object)
		MyCallbacks.PortMappingDeletedEvent.Set()
		MyCallbacks.PortMappingAddedEvent.Set()
	End Sub

End Class

''' <summary>
''' Keeps devices sorted by ServicePtr through Device.CompareTo. BinarySearch with a Nothing
''' comparer uses that ordering, and every access holds the lock on this instance.
''' </summary>
Public Class Devices
	Public Event DeviceAdded(ByVal TheDevice As Device)
	Public Event DeviceUpdated(ByVal TheDevice As Device)
	Public Event DeviceRemoved(ByVal TheDevice As Device)

	Private MyDevices As New ArrayList()

	Public Sub Add(ByVal NewDevice As Device)

		SyncLock Me
			AddHandler NewDevice.DeviceUpdated, AddressOf DeviceWasUpdated

			' When absent, BinarySearch returns the bitwise complement of the insertion point.
			' With services 10 and 30 stored, 20 gives Not 1 = -2, and Not -2 = 1 places it
			' between them.
			Dim MyIndex As Integer = MyDevices.BinarySearch(0, MyDevices.Count, NewDevice, Nothing)
			If MyIndex >= 0 Then
				Throw New ApplicationException("Cannot add device, same one already exists.")
			End If

			MyIndex = Not (MyIndex)

			MyDevices.Insert(MyIndex, NewDevice)

		End SyncLock

		' The event is raised after the lock is released, so handlers can lock this list again.
		RaiseEvent DeviceAdded(NewDevice)

	End Sub

	Public Function Count() As Integer
		SyncLock Me
			Return MyDevices.Count
		End SyncLock
	End Function

	Public Function Item(ByVal Index As Integer) As Device
		SyncLock Me
			Return CType(MyDevices.Item(Index), Device)
		End SyncLock
	End Function

	Public Function FindByService(ByVal ServicePtr As IntPtr) As Device
		SyncLock Me
			' A probe carrying only the service handle is enough, because ordering compares
			' ServicePtr alone.
			Dim dev As New Device(Nothing, ServicePtr)
			Dim FoundIndex As Integer = MyDevices.BinarySearch(0, MyDevices.Count, dev, Nothing)
			If FoundIndex < 0 Then
				Return Nothing
			End If
			Return CType(MyDevices.Item(FoundIndex), Device)
		End SyncLock
	End Function

	''' <summary>
	''' The list is not ordered by device handle, so this search is linear.
	''' </summary>
	Public Function FindByDevice(ByVal DevicePtr As IntPtr) As Device
		SyncLock Me
			Dim dev As Device
			Dim d As IntPtr
			For Each dev In MyDevices
				d = dev.DevicePtr
				If d.ToInt64 = DevicePtr.ToInt64 Then
					Return dev
				End If
			Next
			Return Nothing
		End SyncLock
	End Function

	Public Sub Remove(ByVal TheDevice As Device)
		SyncLock Me

			Dim MyIndex As Integer = MyDevices.BinarySearch(0, MyDevices.Count, TheDevice, Nothing)
			If MyIndex < 0 Then
				Throw New ApplicationException("Cannot remove device, does not exist.")
			End If

			MyDevices.RemoveAt(MyIndex)
			RemoveHandler TheDevice.DeviceUpdated, AddressOf DeviceWasUpdated
		End SyncLock

		RaiseEvent DeviceRemoved(TheDevice)

	End Sub

	''' <summary>
	''' Each device's own update event is relayed here, so Processor needs only one handler for all
	''' devices.
	''' </summary>
	Private Sub DeviceWasUpdated(ByVal TheDevice As Device)

		RaiseEvent DeviceUpdated(TheDevice)

    End Sub

End Class

''' <summary>
''' Holds a native device handle, a service handle and the strings reported at discovery. Every
''' property setter raises DeviceUpdated, including during construction, before anyone can
''' subscribe.
''' </summary>
Public Class Device
	Implements IComparable

	Public Event DeviceUpdated(ByVal TheDevice As Device)

	Public Const Unknown As String = "UNKNOWN"

	Public Property DevicePtr() As IntPtr
		Get
			Return DevicePtrProp
		End Get
		Set(ByVal Value As IntPtr)
			DevicePtrProp = Value
			RaiseEvent DeviceUpdated(Me)

        End Set
	End Property
	Private DevicePtrProp As IntPtr

	Public Property ServicePtr() As IntPtr
		Get
			Return ServicePtrProp
		End Get
		Set(ByVal Value As IntPtr)
			ServicePtrProp = Value
			RaiseEvent DeviceUpdated(Me)

        End Set
	End Property
	Private ServicePtrProp As IntPtr

	Public Property ModelName() As String
		Get
			Return ModelNameProp
		End Get
		Set(ByVal Value As String)
			ModelNameProp = Value
			RaiseEvent DeviceUpdated(Me)

        End Set
	End Property
	Private ModelNameProp As String = Unknown

	Public Property ExternalIP() As String
		Get
			Return ExternalIPProp
		End Get
		Set(ByVal Value As String)
			ExternalIPProp = Value
			RaiseEvent DeviceUpdated(Me)

        End Set
	End Property
	Private ExternalIPProp As String = Unknown

	Public Property InterfaceToHost() As String
		Get
			Return InterfaceToHostProp
		End Get
		Set(ByVal Value As String)
			InterfaceToHostProp = Value
			RaiseEvent DeviceUpdated(Me)

        End Set
	End Property
	Private InterfaceToHostProp As String = Unknown

    Public Sub New(ByVal TheDevicePtr As IntPtr, ByVal TheServicePtr As IntPtr)

		DevicePtr = TheDevicePtr
		ServicePtr = TheServicePtr

    End Sub

	''' <summary>
	''' Identity and order come from ServicePtr compared as Int64. Passing anything but a Device
	''' makes CType throw InvalidCastException.
	''' </summary>
	Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

        Dim TheOtherDevice As Device = CType(obj, Device)

        Return ServicePtr.ToInt64.CompareTo(TheOtherDevice.ServicePtr.ToInt64)

    End Function
End Class

Public Class Callbacks
	Private MyProcessor As Processor
	''' <summary>
	''' An AutoResetEvent releases one waiter and then resets itself.
	''' </summary>
	Public PortMappingAddedEvent As New Threading.AutoResetEvent(False)
	Public PortMappingDeletedEvent As New Threading.AutoResetEvent(False)

	Public Sub New(ByVal TheProcessor As Processor)
		MyProcessor = TheProcessor
	End Sub

	Public Sub GotExternalIPAddress(ByVal UPNPService As Object, ByVal ErrorCode As Integer, ByVal User As Object, ByVal NewExternalIPAddress As String)

        ' The service argument must be a boxed IntPtr for CType to unbox it. An unknown service is
        ' ignored.
        Dim MyDevice As Device = MyProcessor.MyDevices.FindByService(CType(UPNPService, IntPtr))

        If MyDevice IsNot Nothing Then
            MyDevice.ExternalIP = NewExternalIPAddress
        End If

    End Sub

	Public Sub DeviceDiscovered(ByVal Device As Object, ByVal Service As Object, ByVal ModelName As String, ByVal InterfaceToHost As String)

        ' Setting properties here raises DeviceUpdated with no subscribers yet, because
        ' Devices.Add attaches its handler. Add then raises DeviceAdded, which starts the mapping.
        Dim MyDevice As New Device(CType(Device, IntPtr), CType(Service, IntPtr))
		MyDevice.ModelName = ModelName
		MyDevice.InterfaceToHost = InterfaceToHost

        MyProcessor.MyDevices.Add(MyDevice)

    End Sub

	Public Sub DeviceRemoved(ByVal Device As Object)

		Dim MyDevice As Device = MyProcessor.MyDevices.FindByDevice(CType(Device, IntPtr))

        If MyDevice IsNot Nothing Then MyProcessor.MyDevices.Remove(MyDevice)

    End Sub

	Public Sub PortMappingAdded(ByVal Service As Object, ByVal ErrorCode As Integer, ByVal User As Object)

		' The event is signalled whatever ErrorCode reports, so a failed add also releases the
		' waiter.
		PortMappingAddedEvent.Set()

    End Sub

	Public Sub PortMappingDeleted(ByVal Service As Object, ByVal ErrorCode As Integer, ByVal User As Object)

		PortMappingDeletedEvent.Set()

    End Sub

End Class

End Namespace
