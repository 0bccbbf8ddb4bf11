' Shows, hides and positions the SIP through coredll. Show and Hide pass the on or off flag to
' SipShowIM, and GetPosition and SetPosition read and write its rectangle through a SIPINFO.
' HideButton finds the main form's window by class name and caption, brings it to the front, and
' asks SHFullScreen to hide the button.
Imports System.Runtime.InteropServices


Namespace Util.SIP

Module SIP


    Private Const SIPF_OFF As Int32 = 0
    Private Const SIPF_ON As Int32 = 1
    Private Const SIPF_DOCKED As Int32 = 2
    Private Const SIPF_LOCKED As Int32 = 4

    Private Const SIP_STATUS_UNAVAILABLE As Int32 = 0
    Private Const SIP_STATUS_AVAILABLE As Int32 = 1


    Private Const SHFS_SHOWTASKBAR As Int32 = 1
    Private Const SHFS_HIDETASKBAR As Int32 = 2
    Private Const SHFS_SHOWSIPBUTTON As Int32 = 4
    Private Const SHFS_HIDESIPBUTTON As Int32 = 8
    Private Const SHFS_SHOWSTARTICON As Int32 = 16
    Private Const SHFS_HIDESTARTICON As Int32 = 32

    <DllImport("coredll.dll")> Private Sub SipShowIM(ByVal dwFlag As Int32)
    End Sub

    <DllImport("coredll.dll")> Private Function SipStatus() As Int32
    End Function

    <DllImport("coredll.dll")> Private Function SipGetInfo(ByVal pSipInfo As SIPINFO) As Int32
    End Function

    <DllImport("coredll.dll")> Private Function SipSetInfo(ByVal pSipInfo As SIPINFO) As Int32
    End Function


    <DllImport("aygshell.dll", SetLastError:=True)> Private Function SHFullScreen( _
ByVal hwndRequester As IntPtr, ByVal dwState As Int32) As Int32
    End Function
    Private Class SIPINFO
        Public cbSize As Int32
        Public fdwFlags As Int32
        Public rcVisibleDesktop As RECT
        Public rcSipRect As RECT
        Public dwImDataSize As Int32
        Public pvImData As IntPtr
        Public Sub New()
            ' Sets the size field from the managed layout on every new instance, so each
            ' SipGetInfo or SipSetInfo call receives a filled-in size.
            cbSize = Marshal.SizeOf(Me)
        End Sub
    End Class
    Public Structure RECT
        Dim left As Int32
        Dim top As Int32
        Dim right As Int32
        Dim bottom As Int32
    End Structure

    <DllImport("coredll.dll", SetLastError:=True)> Private Function GetCapture() As IntPtr
    End Function

    <DllImport("coredll.dll")> Private Function SetForegroundWindow(ByVal hWnd As IntPtr) As Int32
    End Function
    Private Sub HideButton(ByVal TheMainForm As FormMain)
        Dim FSHandle As IntPtr
        Dim LastWinError As Int32
        Dim RetVal As Int32

        ' set front
        FSHandle = FindWindow("#NETCF_AGL_BASE_", TheMainForm.Text)
        ' The handle is looked up by caption, so it must match the form's current Text. The window
        ' is brought forward before SHFullScreen changes its state.
        RetVal = SetForegroundWindow(FSHandle)
        LastWinError = Marshal.GetLastWin32Error()

        RetVal = SHFullScreen(FSHandle, SHFS_HIDESIPBUTTON)
        LastWinError = Marshal.GetLastWin32Error()
    End Sub
    Public Sub Show()
        SipShowIM(SIPF_ON)
    End Sub
    Public Sub Hide()
        SipShowIM(SIPF_OFF)
    End Sub
    Public Function GetPosition() As RECT
        Dim TheSipInfo As New SIPINFO
        ' The result of SipGetInfo is not checked, so a failed read is not reported.
        SipGetInfo(TheSipInfo)
        Return TheSipInfo.rcSipRect
    End Function
    Public Sub SetPosition(ByVal Pos As RECT)
        Dim TheSipInfo As New SIPINFO
        ' Reads the current info first so that only the rectangle changes; the flags and other
        ' fields are written back as read.
        SipGetInfo(TheSipInfo)
        TheSipInfo.rcSipRect = Pos
        SipSetInfo(TheSipInfo)

    End Sub

End Module

End Namespace
