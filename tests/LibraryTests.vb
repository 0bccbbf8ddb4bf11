Imports DalbeBex
Namespace LibraryJobs

''' <summary>
''' The program started once for the library jobs that need no restart; Dispose quits it.
''' </summary>
Public Class RunningProgram
    Implements IDisposable

    ''' <summary>
    ''' The test framework makes one of these for each test class that asks for it, so each such
    ''' class starts the program once and Dispose quits it after that class's last test.
    ''' </summary>
    Public ReadOnly Form As FormMain = Program.Start()

    Public Sub Dispose() Implements IDisposable.Dispose
        Program.Quit(Form)
    End Sub

End Class

''' <summary>
''' The Library jobs on a running program, each on a folder of its own that it shares and leaves
''' unshared again.
''' </summary>
<Collection("Program")>
Public Class LibraryTests
    Implements IClassFixture(Of RunningProgram)

    Private ReadOnly Form As FormMain

    Public Sub New(ByVal Running As RunningProgram)
        ' Every test in the class works on this one form, so each test unshares what it added to
        ' leave the next test a clean box.
        Form = Running.Form
    End Sub

    ''' <summary>
    ''' The folder is waited for in the box, because a share added through LibraryService reaches
    ''' the box only after it is rebuilt.
    ''' </summary>
    Private Sub Browse(ByVal Path As String)
        ShowLibrary(Form)
        Assert.True(WaitFor(Function() FolderBox(Form).Contains(Path)))
        PickFolder(Form, Array.IndexOf(FolderBox(Form), Path))
    End Sub

    <Fact>
    Public Sub BrowseFollowsTheDiskAndShowsTheFreeSpace()
        ' kept.txt has 5 bytes and gone.txt 1; both are listed before any change on disk.
        Dim Path As String = NewFolder("kept.txt", "12345", "gone.txt", "1")
        Dim Other As String = NewFolder()
        Try
            ' The share is made through LibraryService directly, not through the dialogs, so no
            ' message box needs answering.
            LibraryService.AddFolder(Path)
            Browse(Path)
            Assert.True(WaitFor(Function() ListedFiles(Form).SequenceEqual({"gone.txt 1B", "kept.txt 5B"})))

            ' The label's text and colour are read on the form's thread, since the test runs on
            ' another thread.
            Dim Shown As String = Nothing, Shade As Drawing.Color
            Program.OnUI(Form, Sub()
                                   Shown = Form.LabelFreeSpace.Text
                                   Shade = Form.LabelFreeSpace.ForeColor
                               End Sub)
            Dim Free As Long = LibraryService.GetFolder(Path).MyFreeSpace
            Assert.Equal("Free Space: " & Util.Util.FriendlyFileSize(Free), Shown)
            Assert.Equal(Drawing.Color.Black, Shade)
            ' The figure need only be within 1% of df's, because free space on the disk changes
            ' while the test runs.
            Assert.InRange(Free, DiskFree(Path) * 0.99, DiskFree(Path) * 1.01)

            ' The box is built again when the folders change; the folder browsed stays chosen.
            LibraryService.AddFolder(Other)
            Assert.True(WaitFor(Function() FolderBox(Form).Contains(Other)))
            Dim Chosen As String = Nothing
            ' After the box is rebuilt for Other, the selected item must still be Path and not the
            ' first entry.
            Program.OnUI(Form, Sub() Chosen = CStr(Form.ComboBoxLibFolders.SelectedItem))
            Assert.Equal(Path, Chosen)

            IO.File.WriteAllText(IO.Path.Combine(Path, "new.txt"), "abc")
            IO.File.Delete(IO.Path.Combine(Path, "gone.txt"))
            ' No library call is made between the disk change and the check: the list must pick up
            ' new.txt and drop gone.txt by itself.
            Assert.True(WaitFor(Function() ListedFiles(Form).SequenceEqual({"kept.txt 5B", "new.txt 3B"}), 50))
        Finally
            Unshare(Path)
            Unshare(Other)
        End Try
    End Sub

    Private Shared Function DiskFree(ByVal Path As String) As Long
        ' -B1 gives the size in bytes and --output=avail gives only the available space, so the
        ' output is a header line followed by one number.
        Dim Df As Process = Process.Start(New ProcessStartInfo("df", "-B1 --output=avail """ & Path & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Lines() As String = Df.StandardOutput.ReadToEnd().Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        ' The output is read to the end before WaitForExit, so a full pipe cannot leave df waiting
        ' on the reader.
        Df.WaitForExit()
        ' Lines(0) is the header, and Lines(1) is the byte count, e.g. "Avail" then "123456".
        Return Long.Parse(Lines(1).Trim())
    End Function

    <Fact>
    Public Sub RemoveAShareTakesItsFilesOutOfTheLibrary()
        Dim Path As String = NewFolder("zanzibar map.txt", "map")
        ' The same content in a second folder gives the same SHA1, so both shares map to one URN.
        Dim Copy As String = NewFolder("zanzibar map.txt", "map")
        Try
            LibraryService.AddFolder(Path)
            Assert.True(Hashed(Path, 1))
            Dim Sha1 As URN = LibraryService.GetFolder(Path).GetFile("zanzibar map.txt").SHA1
            Assert.NotNull(LibraryService.GetFileByURN(Sha1))
            ' The same file shared from a second folder, and that share removed: the first is
            ' still found.
            LibraryService.AddFolder(Copy)
            Assert.True(Hashed(Copy, 1))
            LibraryService.RemoveFolder(Copy)
            ' Assert.Same requires that, once the copy is removed, the URN lookup returns the very
            ' File object from the first folder.
            Assert.Same(LibraryService.GetFolder(Path).GetFile("zanzibar map.txt"), LibraryService.GetFileByURN(Sha1))
            Browse(Path)
            Assert.True(WaitFor(Function() ListedFiles(Form).Length = 1))

            ' Remove acts on the folder being browsed, which Browse set to Path.
            Tap(Form, Form.ButtonLibRemove)
            Assert.True(WaitFor(Function() Not FolderBox(Form).Contains(Path)))
            Assert.Null(LibraryService.GetFolder(Path))
            Assert.Null(LibraryService.GetFileByURN(Sha1))
            ' With no hits, MySQL.Search returns Nothing rather than an empty array.
            Assert.Null(LibraryService.MySQL.Search("zanzibar", Nothing))
            Assert.Empty(ListedFiles(Form).Where(Function(Row) Row.StartsWith("zanzibar")))
        Finally
            Unshare(Copy)
            Unshare(Path)
        End Try
    End Sub

    <Fact>
    Public Sub PropertiesShowNameSizeHashesAndSchema()
        ' The content is 19 bytes, which is the figure the properties box must show as its size.
        Dim Path As String = NewFolder("quiet fox.txt", "the quick brown fox")
        Try
            LibraryService.AddFolder(Path)
            Assert.True(Hashed(Path, 1))
            Browse(Path)
            Assert.True(WaitFor(Function() ListedFiles(Form).Length = 1))
            SelectFile(Form, LibraryService.GetFolder(Path), "quiet fox.txt")

            Tap(Form, Form.ButtonLibProperties)
            Dim Shown As String = Answer(Form, "OK")
            Dim TheFile As Library.File = LibraryService.GetFolder(Path).GetFile("quiet fox.txt")
            ' The box text starts with the name, then "Size: " and the byte count, with the lines
            ' ended by CRLF.
            Assert.StartsWith("quiet fox.txt" & vbCrLf & "Size: 19" & vbCrLf, Shown)
            Assert.Contains("Schema: WordProcessing", Shown)
            Assert.Contains("SHA1: " & TheFile.SHA1.ToString, Shown)
            Assert.Contains("TTR: " & TheFile.TTR.ToString, Shown)
        Finally
            Unshare(Path)
        End Try
    End Sub

    <Fact>
    Public Sub OpenHandsTheFileToTheSystemOpener()
        Dim Path As String = NewFolder("song.txt", "la la")
        ' An opener in PATH that only notes what it was given.
        Dim Bin As String = NewFolder("xdg-open", "#!/bin/sh" & vbLf & "echo ""$1"" > """ & Path & "/opened""" & vbLf)
        ' The script must be executable for the program to run it from PATH.
        Process.Start("chmod", "+x """ & Bin & "/xdg-open""").WaitForExit()
        Dim OldPath As String = Environment.GetEnvironmentVariable("PATH")
        ' Bin goes first in PATH, so this opener is found before any system one.
        Environment.SetEnvironmentVariable("PATH", Bin & ":" & OldPath)
        Try
            LibraryService.AddFolder(Path)
            Browse(Path)
            Assert.True(WaitFor(Function() ListedFiles(Form).Length = 1))
            SelectFile(Form, LibraryService.GetFolder(Path), "song.txt")

            Tap(Form, Form.ButtonLibOpen)
            ' The opener must have been given the full path of song.txt.
            Assert.True(WaitFor(Function() IO.File.Exists(Path & "/opened") AndAlso IO.File.ReadAllText(Path & "/opened") = Path & "/song.txt" & vbLf))
        Finally
            ' PATH is restored first, so no later test runs the recording opener.
            Environment.SetEnvironmentVariable("PATH", OldPath)
            Unshare(Path)
            IO.Directory.Delete(Bin, True)
        End Try
    End Sub

    <Fact>
    Public Sub HashingGivesTheSha1AndTigerTreeRootOfEachFile()
        ' The known Tiger tree roots of these bytes.
        Dim Roots As New Dictionary(Of String, String) From {
            {"empty.dat", "LWPNACQDBZRYXW3VHJVCJ64QBZNGHOHHHZWCLNQ"},
            {"a1024.dat", "L66Q4YVNAFWVS23X2HJIRA5ZJ7WXR3F26RSASFA"},
            {"a1025.dat", "PZMRYHGY6LTBEH63ZWAHDORHSYTLO4LEFUIKHWY"}}
        ' The three files are empty, exactly one 1024-byte Tiger tree leaf, and one byte into a
        ' second leaf.
        Dim Path As String = NewFolder("empty.dat", "", "a1024.dat", New String("A"c, 1024), "a1025.dat", New String("A"c, 1025))
        Try
            LibraryService.AddFolder(Path)
            Assert.True(Hashed(Path, 3))
            For Each Name As String In Roots.Keys
                Dim TheFile As Library.File = LibraryService.GetFolder(Path).GetFile(Name)
                ' sha1sum's hex digest is turned into bytes and then base32, which must equal the
                ' URN the library computed.
                Assert.Equal("urn:sha1:" & ConvertBase.ToBase32String(ConvertBase.FromBase16String(Sha1Sum(IO.Path.Combine(Path, Name)))), TheFile.SHA1.ToString)
                Assert.Equal("urn:tree:tiger/:" & Roots(Name), TheFile.TTR.ToString)
                ' The file must be found both through a URN freshly parsed from the SHA1 text and
                ' through the bitprint.
                Assert.Same(TheFile, LibraryService.GetFileByURN(New URN(TheFile.SHA1.ToString)))
                Assert.Same(TheFile, LibraryService.GetFileByURN(TheFile.BP))
            Next
        Finally
            Unshare(Path)
        End Try
    End Sub

    Private Shared Function Sha1Sum(ByVal Path As String) As String
        Dim Tool As Process = Process.Start(New ProcessStartInfo("sha1sum", """" & Path & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Line As String = Tool.StandardOutput.ReadToEnd()
        Tool.WaitForExit()
        ' sha1sum's line starts with the 40 hex digits of the digest, followed by the file name.
        Return Line.Substring(0, 40)
    End Function

    <Fact>
    Public Sub HomeShowsTheFileCountAndSizeOfTheLibrary()
        ' The status is taken before the test starts, so each expected line is relative to what
        ' was already shared.
        Dim Before As Library.Status.LibraryStatusStruct = LibraryService.Status.MyStatus
        ' For example, 1 folder and 2 files gives ", in 1 folder, and 2 files.", and other counts
        ' take the plural.
        Dim Line = Function(Size As Long, Folders As Integer, Files As Integer) "Library" & vbNewLine & "Sharing " & Util.Util.FriendlyFileSize(Size) &
            If(Folders = 1, ", in 1 folder", ", in " & Folders & " folders") & If(Files = 1, ", and 1 file.", ", and " & Files & " files.")
        Dim Path As String = NewFolder("h1.txt", New String("h"c, 1000), "h2.txt", New String("h"c, 3000))
        Dim Big As String = NewFolder()
        Try
            LibraryService.AddFolder(Path)
            ' The second argument prints the label as it last read if the wait fails; the two
            ' files add 1000 plus 3000 bytes.
            Assert.True(WaitFor(Function() TransferTests.HomeText(Form, "LibraryLabel") = Line(Before.SharedFileSize + 4000, Before.SharedFolders + 1, Before.SharedFiles + 2)), TransferTests.HomeText(Form, "LibraryLabel"))

            ' A file past 2 GB counts with its whole size.
            Using Sparse As New IO.FileStream(IO.Path.Combine(Big, "h3.bin"), IO.FileMode.CreateNew)
                ' SetLength makes a 2,621,440,000-byte file, past Integer's 2,147,483,647, without
                ' writing data, so the total must be kept as a Long.
                Sparse.SetLength(2500L * 1024 * 1024)
            End Using
            LibraryService.AddFolder(Big)
            Assert.True(WaitFor(Function() TransferTests.HomeText(Form, "LibraryLabel") = Line(Before.SharedFileSize + 4000 + 2500L * 1024 * 1024, Before.SharedFolders + 2, Before.SharedFiles + 3)), TransferTests.HomeText(Form, "LibraryLabel"))
            LibraryService.RemoveFolder(Big)

            LibraryService.RemoveFolder(Path)
            ' Once both shares are removed, the line must be back to the figures taken before the
            ' test.
            Assert.True(WaitFor(Function() TransferTests.HomeText(Form, "LibraryLabel") = Line(Before.SharedFileSize, Before.SharedFolders, Before.SharedFiles)), TransferTests.HomeText(Form, "LibraryLabel"))
        Finally
            Unshare(Big)
            Unshare(Path)
        End Try
    End Sub

End Class
End Namespace
