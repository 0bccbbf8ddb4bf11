' Formatting and comparison helpers plus a disk-space call. FriendlyFileSize and FriendlySpeed
' share one scheme: pick the largest unit whose value is at least 1, show one decimal up to 10 of
' that unit and whole numbers above, and fall back to the base unit. ArrayEqual compares bytes,
' and GetResourceBitmap loads an embedded image.
Imports System.Runtime.InteropServices

Namespace Util

Public Module Util

    ''' <summary>
    ''' Fills the three ByRef totals in bytes for the given directory and returns False if the call
    ''' fails.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("coreDLL.dll")> _
    Public Function GetDiskFreeSpaceEx(ByVal DirectoryName As String, _
    ByRef lpFreeBytesAvailableToCaller As Long, _
    ByRef lpTotalNumberOfBytes As Long, _
    ByRef lpTotalNumberOfFreeBytes As Long) As Boolean
    End Function

    Public Function FriendlyFileSize(ByVal TheSize As Int64) As String
        Const MB As Int64 = 1048576
        Const KB As Int64 = 1024
        Dim MBSize As Double
        Dim TenthMBSize As Int32
        Dim TheStr As String
        MBSize = TheSize / MB
        If MBSize >= 1 Then
            ' Counts tenths of a MB, rounded by Math.Round to the nearest even value on ties.
            ' 1572864 bytes gives 15 and is shown as 1.5MB. 20971520 gives 200, which is over 100,
            ' so it is shown as 20MB.
            TenthMBSize = Math.Round(TheSize / (MB / 10))
            If TenthMBSize <= 100 Then
                TheStr = (TenthMBSize / 10) & "MB"
                Return TheStr
            Else
                Return CInt(Math.Round(MBSize)) & "MB"
            End If
        End If
        MBSize = TheSize / KB
        If MBSize >= 1 Then
            TenthMBSize = Math.Round(TheSize / (KB / 10))
            If TenthMBSize <= 100 Then
                TheStr = (TenthMBSize / 10) & "KB"
                Return TheStr
            Else
                Return CInt(Math.Round(MBSize)) & "KB"
            End If
        End If
        ' Sizes under 1024, including zero and negative values, are shown in plain bytes, e.g.
        ' 512B.
        Return (CStr(TheSize) & "B")
    End Function

    Public Function FriendlySpeed(ByVal TheSpeedKilobits As Int32, Optional ByVal InKB As Boolean = False) As String

        Dim GBSize As Double
        Dim TenthGBSize As Int32
        Const Meg As Int64 = 1048576
        Const K As Int64 = 1024

        If InKB Then
            ' The input is in kilobits, so the byte units also divide by 8: 12288 kilobits is
            ' 12288 / 8192 = 1.5, shown as 1.5MB/s.
            GBSize = TheSpeedKilobits / (Meg * 8)
            If GBSize >= 1 Then
                TenthGBSize = Math.Round(TheSpeedKilobits / (Meg * 8 / 10))
                If TenthGBSize <= 100 Then
                    Return (TenthGBSize / 10) & "GB/s"
                Else
                    Return CInt(Math.Round(GBSize)) & "GB/s"
                End If
            End If
            GBSize = TheSpeedKilobits / (K * 8)
            If GBSize >= 1 Then
                TenthGBSize = Math.Round(TheSpeedKilobits / (K * 8 / 10))
                If TenthGBSize <= 100 Then
                    Return (TenthGBSize / 10) & "MB/s"
                Else
                    Return CInt(Math.Round(GBSize)) & "MB/s"
                End If
            End If
            ' Below 8192 kilobits the result is not rounded: 100 gives 12.5KB/s.
            Return (TheSpeedKilobits / 8) & "KB/s"
        Else
            ' Bit units use the same thresholds without the factor of 8: 1536 kilobits gives
            ' 1.5Mb/s and 512 gives 512Kb/s.
            GBSize = TheSpeedKilobits / (Meg)
            If GBSize >= 1 Then
                TenthGBSize = Math.Round(TheSpeedKilobits / (Meg / 10))
                If TenthGBSize <= 100 Then
                    Return (TenthGBSize / 10) & "Gb/s"
                Else
                    Return CInt(Math.Round(GBSize)) & "Gb/s"
                End If
            End If
            GBSize = TheSpeedKilobits / (K)
            If GBSize >= 1 Then
                TenthGBSize = Math.Round(TheSpeedKilobits / (K / 10))
                If TenthGBSize <= 100 Then
                    Return (TenthGBSize / 10) & "Mb/s"
                Else
                    Return CInt(Math.Round(GBSize)) & "Mb/s"
                End If
            End If
            Return (CStr(TheSpeedKilobits) & "Kb/s")
        End If

    End Function

    Public Function FriendlyPercent(ByVal ThePercent As Single) As String
        ' ThePercent is a fraction, and Int truncates downward, so 0.12345 gives 12.3% and 0.9999
        ' gives 99.9%.
        Return (Int(ThePercent * 1000) / 10).ToString & "%"
    End Function

    Public Function ArrayEqual(ByVal Array1 As Byte(), ByVal Array2 As Byte()) As Boolean
        ' Lengths are compared first so the loop never indexes past Array2; a Nothing array fails
        ' on Length.
        If Array1.Length <> Array2.Length Then
            Return False
        End If
        Dim i As Integer
        For i = 0 To Array1.Length - 1
            If Array1(i) <> Array2(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Compares Count bytes from each start position with no range check, so both ranges must fit
    ''' their arrays. A Count of zero or less returns True.
    ''' </summary>
    Public Function ArrayEqual(ByVal Array1 As Byte(), ByVal Array1Position As Integer, ByVal Array2 As Byte(), ByVal Array2Position As Integer, ByVal Count As Integer) As Boolean
        Dim i As Integer
        Dim j As Integer
        j = Array2Position
        For i = Array1Position To Array1Position + Count - 1
            If Array1(i) <> Array2(j) Then
                Return False
            End If
            j += 1
        Next
        Return True
    End Function

    Public Function GetResourceBitmap(ByVal Name As String) As Drawing.Bitmap
        Dim BitmapStream As System.IO.Stream
        ' On high-DPI screens the "HI_" variant is tried first, and the normal resource is the
        ' fallback. Names carry the "DalbeBex." root namespace prefix.
        If Scale.IsHIDPI Then
            BitmapStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DalbeBex.HI_" & Name)
            If BitmapStream Is Nothing Then
                BitmapStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DalbeBex." & Name)
            End If
        Else
            BitmapStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DalbeBex." & Name)
        End If
        ' A name found under neither prefix reaches this line as a Nothing stream, so callers must
        ' pass a name that is embedded in the assembly.
        Return New Drawing.Bitmap(BitmapStream)
    End Function

End Module

End Namespace
