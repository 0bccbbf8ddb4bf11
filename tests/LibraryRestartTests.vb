Imports DalbeBex
Namespace LibraryJobs

''' <summary>
''' The library jobs whose result must outlive a restart: the shared folders, and a download's
''' temp file with the parts it has.
''' </summary>
<Collection("Program")>
Public Class LibraryRestartTests

    <Fact>
    Public Sub ShareAFolderWithItsSubfoldersAndKeepItAfterARestart()
        ' The folder holds one.txt with 3 bytes and two.bin with 2048 bytes, which the list later
        ' shows as "3B" and "2KB".
        Dim Root As String = NewFolder("one.txt", "abc", "two.bin", New String("x"c, 2048))
        Dim SubFolder As String = IO.Path.Combine(Root, "sub")
        ' The subfolder is empty and must exist before the share, so that answering Yes to the
        ' sub-folders question adds it as a folder of its own.
        IO.Directory.CreateDirectory(SubFolder)
        Dim Made As String = IO.Path.Combine(Root, "made")
        Dim Form As FormMain = Program.Start()
        Try
            ShowLibrary(Form)
            ' Index 0 of the folder box is "Add New Folder..."; picking it first brings a notice
            ' that the folder will be publicly shared, and only after OK does the path dialog
            ' open.
            PickFolder(Form, 0)
            Assert.Contains("publicly shared", Answer(Form, "OK"))
            Dim Dialog As InputDialog = PathDialog(Form)
            Program.OnUI(Form, Sub() Dialog.Text = "")
            ' With an empty path, Ok stays disabled, so the dialog cannot be confirmed until a
            ' path is typed.
            Assert.False(DialogButton(Dialog, "Ok").Enabled)
            Program.OnUI(Form, Sub() Dialog.Text = Root)
            Tap(Form, DialogButton(Dialog, "Ok"))
            Assert.Contains("sub-folders", Answer(Form, "Yes"))
            Assert.True(WaitFor(Function() FolderBox(Form).Contains(Root) And FolderBox(Form).Contains(SubFolder)))
            ' The index is looked up each time, since Root's place in the box shifts as folders
            ' are added.
            PickFolder(Form, Array.IndexOf(FolderBox(Form), Root))
            ' Each row is the name and a friendly size, in name order, and only Root's own files
            ' show, not the subfolder's contents.
            Assert.True(WaitFor(Function() ListedFiles(Form).SequenceEqual({"one.txt 3B", "two.bin 2KB"})))

            ' A folder that is not there is left unmade when the user declines, and the box moves
            ' off "Add New Folder..."; it is made when the user agrees; a trailing separator goes.
            PickFolder(Form, 0)
            ' The shared notice comes up again each time index 0 is picked, so it must be answered
            ' before the path dialog appears.
            Answer(Form, "OK")
            Dialog = PathDialog(Form)
            Program.OnUI(Form, Sub() Dialog.Text = Made)
            Tap(Form, DialogButton(Dialog, "Ok"))
            Assert.Contains("does not exist", Answer(Form, "No"))
            Assert.True(WaitFor(Function()
                                    Dim Index As Integer
                                    ' SelectedIndex is read on the form's thread, and the wait
                                    ' repeats until the box has left index 0 after the No.
                                    Program.OnUI(Form, Sub() Index = Form.ComboBoxLibFolders.SelectedIndex)
                                    Return Index <> 0
                                End Function))
            Assert.False(IO.Directory.Exists(Made))
            PickFolder(Form, 0)
            Answer(Form, "OK")
            Dialog = PathDialog(Form)
            ' The path ends in "/", yet the box must list Made without it, as the Contains(Made)
            ' check below requires.
            Program.OnUI(Form, Sub() Dialog.Text = Made & "/")
            Tap(Form, DialogButton(Dialog, "Ok"))
            Assert.Contains("does not exist", Answer(Form, "Yes"))
            Assert.True(WaitFor(Function() FolderBox(Form).Contains(Made)))
            Assert.True(IO.Directory.Exists(Made))
        Catch
            ' Only a failed run unshares here before rethrowing; a passing run keeps its shares so
            ' that the second start has something to read back.
            For Each Path As String In {Made, SubFolder, Root}
                Unshare(Path)
            Next
            Throw
        Finally
            Program.Quit(Form)
        End Try

        ' This start shares nothing itself, so any folder in the box came from what the first run
        ' kept.
        Form = Program.Start()
        Try
            ' A subset check is used because folders shared outside this test may also be listed.
            Assert.Subset(New HashSet(Of String)(FolderBox(Form)), New HashSet(Of String) From {Root, SubFolder, Made})
            ' The count is waited for because the folder may still be loading after the start; 2
            ' matches the two files listed in the first run.
            Assert.True(WaitFor(Function() LibraryService.GetFolder(Root).GetItemCount = 2))
        Finally
            For Each Path As String In {Made, SubFolder, Root}
                Unshare(Path)
            Next
            Program.Quit(Form)
        End Try
    End Sub

    ''' <summary>
    ''' A temp download is made with part of its data marked valid, the program quits, and a fresh
    ''' start must rebuild the same file from FileInfo.pg2.
    ''' </summary>
    <Fact>
    Public Sub ATempFileComesBackWithItsValidPartsAfterARestart()
        Dim TempPath As String = IO.Path.Combine(Program.AppDir, "Temp")
        Dim Form As FormMain = Program.Start()
        Dim Name As String
        Try
            ' Download ID 7 and size 4096 are checked after the restart, where this .txt name is
            ' expected to have the WordProcessing schema.
            Dim Download As Library.File = LibraryService.GetTempFolder.CreateTempFile(7, "half song.txt", 4096, Nothing, Nothing, Nothing)
            Name = Download.FileName
            Dim Output As IO.Stream = Download.BaseFileStream.GetFileStream
            ' Only the first 1024 of the 4096 bytes are written; SetRange(0, 1023) marks them
            ' valid, inclusive at both ends, which reads back as "bytes 0-1023".
            Output.Write(New Byte(1023) {}, 0, 1024)
            Output.Close()
            Download.ValidParts.AddToValidated(New DataStructures.Sets.SetRange(0, 1023))
        Finally
            Program.Quit(Form)
        End Try
        ' The record file must be on disk once Quit returns, before the second start reads it.
        Assert.True(IO.File.Exists(IO.Path.Combine(TempPath, "FileInfo.pg2")))

        Form = Program.Start()
        Try
            Dim Back As Library.File = LibraryService.GetTempFolder.GetFile(Name)
            Assert.NotNull(Back)
            Assert.Equal(Library.FileTypeEnum.Incomplete, Back.Type)
            Assert.Equal(7, Back.DownloadID)
            Assert.Equal(4096L, Back.Size)
            Assert.IsType(Of Library.Schema.WordProcessing)(Back.Schema)
            Assert.Equal("bytes 0-1023", Back.ValidParts.GetX_Available_Ranges)
        Finally
            Program.Quit(Form)
            ' Both the temp file and its record are removed, so no later start loads this
            ' download.
            IO.File.Delete(IO.Path.Combine(TempPath, Name))
            IO.File.Delete(IO.Path.Combine(TempPath, "FileInfo.pg2"))
        End Try
    End Sub

End Class
End Namespace
