' Holds the program's process-wide state and its entry point. Main checks that the native DLL
' reports version 1, then runs FileCleanup to swap in a pending executable, and starts the main
' form only if that succeeds. The public fields are shared service instances, threads and
' priorities that other code reaches directly. There are also version strings, built once from the
' executing assembly's version.
Imports DalbeBex.Library.LibraryIO
Imports DalbeBex.Transfers
Imports DalbeBex.Discovery
Imports System.Threading
Imports System.IO
Imports System.Reflection

Module _Module

    Public Const LicenseLength As Integer = 180
    ''' <summary>
    ''' Native timing calls from coredll.dll, the Windows CE system library.
    ''' </summary>
    Public Declare Function QueryPerformanceCounter Lib "coredll.dll" (ByRef perfCounter As Long) As Integer
    Public Declare Function QueryPerformanceFrequency Lib "coredll.dll" (ByRef frequency As Long) As Integer
    ''' <summary>
    ''' Entry point named Version in the application's native DLL; Main requires it to return 1.
    ''' </summary>
    Public Declare Function DLLVersion Lib "DalbeBex.DLL" Alias "Version" () As Byte
    Public QPerformanceFreq As Long

    Public BackBuffer As DalbeBex.Controls.BackBuffer
    Public SettingsService As ClassSettings


    Public NetworkCore As NetCoreClass
    Public NetworkCoreThreadPriority As ThreadPriority = ThreadPriority.BelowNormal
    Public NetworkCoreThread As System.Threading.Thread

	Public G2ConnectionService As ClassG2ConnectionService

    Public TransferService As DalbeBex.Transfers.ClassTransfersService
    Public TransferThread As Thread
    Public TransferThreadPriority As ThreadPriority = ThreadPriority.BelowNormal

    Public DiscoveryService As DalbeBex.Discovery.DiscoveryService

    Public UDPTransceiver As ClassUDPTransceiver

    Public LibraryService As DalbeBex.Library.LibraryService
    Public LibraryServiceThreadPriority As ThreadPriority = ThreadPriority.BelowNormal
    Public LibraryServiceThread As System.Threading.Thread

	Public SearchService As ClassSearchService
	Public DebugService As ClassDebugWriter
    ''' <summary>
    ''' Unlike the other service fields, this one is created at declaration, so it exists before any
    ''' of the others is assigned.
    ''' </summary>
    Public MessageService As New ClassMessageService
    Public Scale As New DalbeBex.VGA.Scale
    Public Const PG2TierDesignator As String = "Pro"
    Public Const PG2QualityDesignator As String = "Beta"
    Public AppPath As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)

    ''' <summary>
    ''' The short version is the assembly build number plus the tier, e.g. version 1.2.345 gives
    ''' "345 Pro"; the long form below gives "1.2 Pro (Build 345 Beta)".
    ''' </summary>
    Public PG2Version As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Build.ToString & " " & PG2TierDesignator
    Public PG2LongVersion As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major.ToString & "." & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor.ToString & " " & PG2TierDesignator & " (Build " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Build.ToString & " " & PG2QualityDesignator & ")"


    ''' <summary>
    ''' The user-agent text is the application name followed by the short version string.
    ''' </summary>
    Public PG2UserAgent As String = "DalbeBex " & PG2Version
	Public PG2Vendor As String = "PGII"

    Public Declare Function FindWindow Lib "coredll.dll" (ByVal lpClass As String, _
                                                    ByVal lpTitle As String) As IntPtr

	Public LicenseExpMsg As String = "Thank you for testing DalbeBex Pro " & PG2QualityDesignator & ". This version has expired after " & LicenseLength.ToString & " days. Please download and install a new version from downloads.example."


	'NOTE: THIS DOES NOT NEED TO BE PROCESSED FOR SOAP ENCODING, AS PEER NAMES USING THESE CHARCATERS WON'T BE ACCEPTED AS THEY WILL CONFLICT WITH OTHER MESSAGES, BY CONTAST, GNUTELLA FILENAMES ARE ENCODED FOR THEIR NON-US-ASCII CHARS AND QUOTE ENCLOSED
	Public TokenSeparators() As Char = New Char() {CType(" ", Char), CType(".", Char), CType("-", Char), CType("_", Char)}
    ''' <summary>
    ''' Shared UI colors: gray is RGB(140,140,140) and light gray is RGB(230,230,230).
    ''' </summary>
    Public ColorGray As Drawing.Color = Drawing.Color.FromArgb(140, 140, 140)
    Public ColorLightGray As Drawing.Color = Drawing.Color.FromArgb(230, 230, 230)

    ''' <summary>
    ''' Starts unsignaled; each Set releases one waiting thread, and the event then resets
    ''' automatically.
    ''' </summary>
    Public resetNetCore As New System.Threading.AutoResetEvent(False)

    Public Sub Main()
		Dim TheDLLVersion As Byte
		Try
			' Any exception from calling the native DLL, such as the DLL being missing, stops
			' startup with a reinstall message.
			TheDLLVersion = DLLVersion()
		Catch ex As Exception
			MsgBox("Warning: Error accessing DalbeBex.DLL, please reinstall.", MsgBoxStyle.Critical, "DalbeBex Pro")
			Exit Sub
		End Try
		If TheDLLVersion <> 1 Then
			MsgBox("Warning: DalbeBex.DLL is the incorrect version, please reinstall.", MsgBoxStyle.Critical, "DalbeBex Pro")
			Exit Sub
		End If
		Dim forma As New FormMain
		' The form is constructed first because FileCleanup takes its GetAppPath; if cleanup
		' reports failure, the form is never shown.
		If FileCleanup(forma.GetAppPath) Then
			Application.Run(forma)
		End If
    End Sub
	''' <summary>
	''' A pending DalbeBexApp.exe replaces DalbeBex.exe: the old file is deleted, then the new one
	''' is renamed into its place. Returns False if either step fails.
	''' </summary>
	Public Function FileCleanup(ByVal AppPath As String) As Boolean
		If File.Exists(AppPath & "\DalbeBexApp.exe") Then
			If File.Exists(AppPath & "\DalbeBex.exe") Then
				Dim Time As Integer = Util.Timing.Timing.NowMS
				Dim SuccessfullyDeleted As Boolean
				' Deletion is retried in a tight loop for up to 5000 ms, because File.Delete
				' throws while the file is in use; exceptions are swallowed until the time limit
				' passes.
				Do
					Try
						File.Delete(AppPath & "\DalbeBex.exe")
						SuccessfullyDeleted = True
					Catch ex As Exception
					End Try
				Loop Until SuccessfullyDeleted Or Util.Timing.Timing.TotalMS(Time) > 5000
				If Not SuccessfullyDeleted Then
					MsgBox("Unable to delete DalbeBex.exe. Please manually delete DalbeBex.exe and rename DalbeBexApp.exe to DalbeBex.exe then restart DalbeBex Pro.", MsgBoxStyle.Exclamation, "DalbeBex File Cleanup")
					Return False
				End If
			End If
			' Reached either after a successful delete or when only the new file existed; a failed
			' rename also stops startup.
			Try
				File.Move(AppPath & "\DalbeBexApp.exe", AppPath & "\DalbeBex.exe")
			Catch ex As Exception
				MsgBox("Unable to rename DalbeBexApp.exe to DalbeBex.exe. Please do so manually and restart DalbeBex Pro.", MsgBoxStyle.Exclamation, "DalbeBex File Cleanup")
				Return False
			End Try
		End If
		' The leftover cab file is removed on a best-effort basis, and a failure here does not
		' block startup.
		If File.Exists(AppPath & "\" & "netcf.core.ppc3.cab") Then
			Try
				File.Delete(AppPath & "\" & "netcf.core.ppc3.cab")
			Catch ex As Exception
			End Try
		End If
		Return True
	End Function
End Module
''' <summary>
''' Raw UDP datagram as handed to ProcessUDPPacket, which reads PacketMemoryStream and IPEndPoint
''' and neither sets nor reads Packet.
''' </summary>
Public Class ClassUTPayload

    Public Packet As ClassPacket
    Public PacketMemoryStream As System.IO.MemoryStream
    Public IPEndPoint As System.Net.IPEndPoint
    Public Reliable As Boolean
End Class
