''' <summary>
''' Writes timestamped diagnostic lines into one file per section name under a Debug folder beside
''' the application, gated by three switches read from settings when the object is built. The
''' constructor reads the switches and, if any is on, creates the folder and empties it, so each run
''' starts with no old files. Both Write overloads check Disposed and the switches before passing
''' text to WriteDebug, which opens a section's file on first use and keeps its writer in Streams
''' for reuse. Dispose flushes and closes every cached writer, after which writes are ignored.
''' </summary>
Public Class ClassDebugWriter : Implements IDisposable
    Private Disposed As Boolean
    Private DebugPath As String
    Private Const Flush As Boolean = True
    Private Streams As New Hashtable
    Public Debug As Boolean
    Public Performance As Boolean
    Public Critical As Boolean

    Public Enum DebugTypes
        None = 0
        Standard = 1
        Performance = 2
        Critical = 4
    End Enum

    Public Sub New()
        ' Boolean.Parse accepts only true or false text, in any case, so any other setting value
        ' makes the constructor throw.
        Debug = Boolean.Parse(SettingsService.ReadWrite("Debug", Nothing))
        Performance = Boolean.Parse(SettingsService.ReadWrite("Debug.Performance", Nothing))
        Critical = Boolean.Parse(SettingsService.ReadWrite("Debug.Critical", Nothing))
        If Debug = True Or Performance = True Or Critical = True Then
            If System.IO.Directory.Exists(FormMain.FormInstance.GetAppPath() & "\Debug") = False Then
                System.IO.Directory.CreateDirectory(FormMain.FormInstance.GetAppPath() & "\Debug")
            End If

            DebugPath = FormMain.FormInstance.GetAppPath() & "\Debug\"
            Dim FilesToDelete() As String = IO.Directory.GetFiles(DebugPath)
            Dim afile As String
            For Each afile In FilesToDelete
                IO.File.Delete(afile)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Synchronized locks the instance for the whole call, so concurrent callers cannot interleave
    ''' the check-then-add on Streams or their lines.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)> _
    Private Sub WriteDebug(ByVal Section As String, ByVal Text As String)
        Dim DebugWriter As IO.StreamWriter
        If Streams.Contains(Section) Then
            DebugWriter = Streams(Section)
        Else
            Dim fs As IO.FileStream = IO.File.Open(DebugPath & Section, IO.FileMode.Append)
            DebugWriter = New IO.StreamWriter(fs)
            Streams.Add(Section, DebugWriter)
        End If
        ' Only the write and flush are guarded, so a failing write never reaches the caller;
        ' opening the file above is outside this guard and can still throw.
        Try
            DebugWriter.Write("[" & Now & "] ")
            DebugWriter.WriteLine(Text)
            DebugWriter.Flush()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Write(ByVal Section As String, ByVal Text As String, Optional ByVal IsPerformance As Boolean = False)
        'performance and debug is triggered by the machine not in as much control as critical and standard debugging.
        If Disposed = False Then
            If IsPerformance = True And Performance = False Then Exit Sub
            If IsPerformance = False And Debug = False Then Exit Sub
            WriteDebug(Section, Text)
        End If
    End Sub
    Public Sub Write(ByVal Section As String, ByVal Text As String, ByVal DebugType As DebugTypes)
        If Disposed = False Then
            ' DebugType is a bit mask. For Standard Or Critical (5) with Debug off and Critical
            ' on, 5 And 4 gives 4, so the line is written.
            If ((DebugType And DebugTypes.Standard) <> 0 And Debug = True) Or _
             ((DebugType And DebugTypes.Performance) <> 0 And Performance = True) Or _
             ((DebugType And DebugTypes.Critical) <> 0 And Critical = True) Then
                WriteDebug(Section, Text)
            End If
        End If
    End Sub

#Region " IDisposable Support "
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Disposed Then
            ' With every switch off no writer was ever opened, so this returns without marking the
            ' object disposed.
            If Debug = False And Performance = False And Critical = False Then Exit Sub
            Disposed = True
            Dim Keys As ICollection = Streams.Keys
            Dim CurrentKey As String
            For Each CurrentKey In Keys
                Dim DebugWriter As IO.StreamWriter = Streams(CurrentKey)
                DebugWriter.Flush()
                DebugWriter.Close()
            Next
        End If
    End Sub
#End Region

End Class
