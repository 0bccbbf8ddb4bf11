' Starts programs on the device through coredll: CreateProcess launches an executable with a
' command line, and ShellExecute opens a path through the shell. Both build the native arguments
' by hand. CreateProcess uses a zeroed 128-byte buffer for the startup block, and ShellExecute
' uses a SHELLEXECUTEEXclass pointing at a LocalAlloc'd Unicode path, which it frees before
' returning.
Imports System.Runtime.InteropServices

Namespace Util.Process

Module Process

    ''' <summary>
    ''' Receives the process and thread handles and ids. When a caller passes its own instance,
    ''' closing hThread and hProcess is the caller's job.
    ''' </summary>
    Public Class ProcessInfo
        Public hProcess As IntPtr
        Public hThread As IntPtr
        Public ProcessID As IntPtr
        Public ThreadID As IntPtr
    End Class

    ''' <summary>
    ''' Private native declaration; the public CreateProcess below shares the name and reaches this
    ''' one through its ten-argument call.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Function CreateProcess(ByVal imageName As String, _
                                   ByVal cmdLine As String, _
                                   ByVal lpProcessAttributes As IntPtr, _
                                   ByVal lpThreadAttributes As IntPtr, _
                                   ByVal boolInheritHandles As Int32, _
                                   ByVal dwCreationFlags As Int32, _
                                   ByVal lpEnvironment As IntPtr, _
                                   ByVal lpCurrentDir As IntPtr, _
                                   ByVal si() As Byte, _
                                   ByVal pi As ProcessInfo) As Int32
    End Function

    <DllImport("CoreDll.dll")> _
    Private Function GetLastError() As Int32
    End Function

    <DllImport("CoreDll.dll")> _
    Private Function CloseHandle(ByVal hObject As IntPtr) As Int32
    End Function


    '2006-10-29 - changed to have proc info as a default value
    Public Function CreateProcess(ByVal ExeName As String, Optional ByVal CmdLine As String = "", Optional ByVal PI As ProcessInfo = Nothing) As Boolean
        Dim si As Byte()
        Dim ReturnValue As Int32
        ' A 128-byte zero buffer stands for the startup information. The zero arguments ask for no
        ' handle inheritance and no creation flags.
        si = New Byte(127) {}
        Dim OwnsPI As Boolean = (PI Is Nothing)
        If PI Is Nothing Then
            PI = New ProcessInfo
        End If

        ReturnValue = CreateProcess(ExeName, _
                                   CmdLine, _
                                   IntPtr.Zero, _
                                   IntPtr.Zero, _
                                   0, _
                                   0, _
                                   IntPtr.Zero, _
                                   IntPtr.Zero, _
                                   si, _
                                   PI)
        ' Handles are closed only on success, and only when this method made the ProcessInfo,
        ' since no caller could reach them otherwise. A caller-supplied ProcessInfo keeps them
        ' open.
        If ReturnValue <> 0 AndAlso OwnsPI Then
            CloseHandle(PI.hThread)
            CloseHandle(PI.hProcess)
        End If
        Return ReturnValue <> 0

    End Function

    ''' <summary>
    ''' Sequential layout mirrors the native structure, and as a class it is passed to
    ''' ShellExecuteEx by reference.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Class SHELLEXECUTEEXclass
        Public cbSize As UInt32
        Public fMask As UInt32
        Public hwnd As IntPtr
        Public lpVerb As IntPtr
        Public lpFile As IntPtr
        Public lpParameters As IntPtr
        Public lpDirectory As IntPtr
        Public nShow As Int32
        Public hInstApp As IntPtr
        'Optional members
        Public lpIDList As IntPtr
        Public lpClass As IntPtr
        Public hkeyClass As IntPtr
        Public dwHotKey As UInt32
        Public hIcon As IntPtr
        Public hProcess As IntPtr
    End Class

    <DllImport("coredll")> _
    Private Function ShellExecuteEx(ByVal ex As SHELLEXECUTEEXclass) As Int32
    End Function

    <DllImport("coredll")> _
    Private Function LocalAlloc(ByVal flags As Int32, ByVal size As Int32) As IntPtr
    End Function

    <DllImport("coredll")> _
    Private Sub LocalFree(ByVal ptr As IntPtr)
    End Sub

    Public Function ShellExecute(ByVal TheFullPath As String) As Int32

        'shellexecute requires a pointer to the exe name
        Dim Str As String
        Str = TheFullPath
        Dim MemSize As Int32
        'compute byte size requirement (ensuring plenty of room)
        MemSize = Str.Length * 2 + 2
        'allocate ptr space
        Dim Ptr As IntPtr
        ' Two bytes per UTF-16 unit plus two for the terminator: a 6-character path needs 14
        ' bytes, and the copy below writes the first 12, leaving the final two bytes untouched.
        Ptr = LocalAlloc(64, MemSize)
        'copy in unicode filename to ptr
        Runtime.InteropServices.Marshal.Copy(System.Text.Encoding.Unicode.GetBytes(Str), 0, Ptr, MemSize - 2)

        Dim ReturnCode As Int32

        Dim ExecInfo As New SHELLEXECUTEEXclass()
        ' 60 is 15 fields of 4 bytes each on a 32-bit device.
        ExecInfo.cbSize = UInt32.Parse("60")    'sizeof(SHELLEXECUTEEX)
        ExecInfo.dwHotKey = UInt32.Parse("0")
        ExecInfo.fMask = UInt32.Parse("0")
        ExecInfo.hIcon = IntPtr.Zero
        ExecInfo.hInstApp = IntPtr.Zero
        ExecInfo.hProcess = IntPtr.Zero
        ExecInfo.lpClass = IntPtr.Zero
        ExecInfo.lpDirectory = IntPtr.Zero
        ExecInfo.lpIDList = IntPtr.Zero
        ExecInfo.lpParameters = IntPtr.Zero
        ExecInfo.lpVerb = IntPtr.Zero
        ExecInfo.nShow = 0        'nCmdShow for ShowsWindow()
        ExecInfo.lpFile = Ptr

        ReturnCode = ShellExecuteEx(ExecInfo)

        ' The buffer is freed once ShellExecuteEx has returned, and its raw result is passed back
        ' unchanged.
        LocalFree(Ptr)

        Return ReturnCode
    End Function

End Module

End Namespace
