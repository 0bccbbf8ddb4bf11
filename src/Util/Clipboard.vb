' Reads and writes text on the device clipboard through coredll calls, using clipboard format 13
' in both directions. Each access opens the clipboard with no owner window, does its one read or
' write, and closes it again before returning.
Imports System.Runtime.InteropServices

Namespace Util

Public Class Clipboard

    <DllImport("Coredll.dll", SetLastError:=True)> _
    Public Shared Function OpenClipboard(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("Coredll.dll", SetLastError:=True)> _
    Public Shared Function EmptyClipboard() As Boolean
    End Function

    <DllImport("Coredll.dll", SetLastError:=True)> _
    Public Shared Function SetClipboardData(ByVal uFormat As Int32, ByVal hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("Coredll.dll", SetLastError:=True)> _
    Public Shared Function CloseClipboard() As Boolean
    End Function

    <DllImport("Coredll.dll", SetLastError:=True)> _
    Public Shared Function GetClipboardData(ByVal uFormat As Int32) As IntPtr
    End Function

    <DllImport("Coredll.dll", SetLastError:=True)> _
    Public Shared Function IsClipboardFormatAvailable(ByVal uFormat As Int32) As Boolean
    End Function

    <DllImport("Coredll.dll", SetLastError:=True)> _
    Public Shared Function LocalAlloc(ByVal uFlags As Int32, ByVal uBytes As Int32) As IntPtr
    End Function

    Public ReadOnly Property HasContent() As Boolean
        Get
            Return IsClipboardFormatAvailable(13)
        End Get
    End Property

    Public Property Content() As String
        Get
            Dim Data As IntPtr
            Dim Str As String

            Str = "" 'default return if no data(example: a processes clipboard

            ' Returns the empty string when no format 13 data is present or the clipboard cannot
            ' be opened. The text is copied into a managed string by PtrToStringUni before
            ' CloseClipboard, because the handle from GetClipboardData belongs to the clipboard.
            If HasContent Then
                If OpenClipboard(IntPtr.Zero) Then
                    Data = GetClipboardData(13)
                    Str = Marshal.PtrToStringUni(Data)
                    CloseClipboard()
                End If
            End If


            Return Str
        End Get
        Set(ByVal Value As String)
            ' If the clipboard cannot be opened, the value is dropped with no error.
            ' EmptyClipboard runs first so the new text replaces whatever formats were held.
            If OpenClipboard(IntPtr.Zero) Then
                EmptyClipboard()
                Dim pData As IntPtr
                ' Allocates room for one character more than the text. A zero pointer from a
                ' failed allocation skips SetClipboardData but still closes the clipboard.
                pData = LocalAlloc(64, (Value.ToCharArray().Length + 1) * Marshal.SystemDefaultCharSize)
                If pData.ToInt32() > 0 Then
                    Marshal.Copy(Value.ToCharArray(), 0, pData, Value.Length)
                    SetClipboardData(13, pData)
                End If
                CloseClipboard()
            End If

        End Set
    End Property

End Class

End Namespace
