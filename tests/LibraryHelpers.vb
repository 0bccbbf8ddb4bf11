Imports System.Reflection
Imports DalbeBex
Namespace LibraryJobs

''' <summary>
''' What the library tests do as a user of the running program: folders of files to share, the
''' stylus on a button or a list row, answering the message boxes and the path dialog, and reading
''' what the Library list and the Home summary show.
''' </summary>
Public Module LibraryHelpers

    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Public Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 20) As Boolean
        Return User.WaitFor(Condition, Seconds)
    End Function

    ''' <summary>
    ''' A new folder under the temp directory holding the files given as name, content pairs.
    ''' </summary>
    Public Function NewFolder(ByVal ParamArray NamesAndContents() As String) As String
        Dim Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "dalbebex-" & Guid.NewGuid.ToString("N").Substring(0, 8))
        IO.Directory.CreateDirectory(Path)
        For i As Integer = 0 To NamesAndContents.Length - 1 Step 2
            IO.File.WriteAllText(IO.Path.Combine(Path, NamesAndContents(i)), NamesAndContents(i + 1))
        Next
        Return Path
    End Function

    ''' <summary>
    ''' Takes the folder out of the library, so no later start shares it again, and off the disk.
    ''' </summary>
    Public Sub Unshare(ByVal Path As String)
        If LibraryService.GetFolder(Path) IsNot Nothing Then LibraryService.RemoveFolder(Path)
        If IO.Directory.Exists(Path) Then IO.Directory.Delete(Path, True)
    End Sub

    Public Sub ShowLibrary(ByVal Form As FormMain)
        Program.OnUI(Form, Sub() Form.GoHelper.SwitchToArea(UIHelpers.Go.DefaultAreas.Areas.Library))
    End Sub

    ''' <summary>
    ''' Picks an entry of the folder box, as a tap on it does; a dialog it opens stays open.
    ''' </summary>
    Public Sub PickFolder(ByVal Form As FormMain, ByVal Index As Integer)
        Form.BeginInvoke(New MethodInvoker(Sub() Form.ComboBoxLibFolders.SelectedIndex = Index))
    End Sub

    Public Function FolderBox(ByVal Form As FormMain) As String()
        Dim Items() As String = Nothing
        Program.OnUI(Form, Sub() Items = Form.ComboBoxLibFolders.Items.Cast(Of Object).Select(Function(I) CStr(I)).ToArray())
        Return Items
    End Function

    ''' <summary>
    ''' A tap on a button; what it opens stays open.
    ''' </summary>
    Public Sub Tap(ByVal Form As FormMain, ByVal Button As Control)
        Form.BeginInvoke(New MethodInvoker(Sub() GetType(Control).GetMethod("OnClick", Hidden).Invoke(Button, New Object() {EventArgs.Empty})))
    End Sub

    ''' <summary>
    ''' Selects the row of the Library list showing this file of the folder browsed.
    ''' </summary>
    Public Sub SelectFile(ByVal Form As FormMain, ByVal TheFolder As Library.Folder, ByVal Name As String)
        Dim Index As Integer = Enumerable.Range(0, TheFolder.GetItemCount).First(Function(i) DirectCast(TheFolder.GetItemAt(i), Library.File).FileName = Name)
        Program.OnUI(Form, Sub()
                               Dim Selected As ArrayList = DirectCast(GetType(Controls.AdvListView.AdvListView3).GetField("MySelectedItems", Hidden).GetValue(Form.ListLibFiles), ArrayList)
                               Selected.Clear()
                               Selected.Add(Index)
                           End Sub)
    End Sub

    ''' <summary>
    ''' The rows the Library list shows, as "name size", after it has painted.
    ''' </summary>
    Public Function ListedFiles(ByVal Form As FormMain) As String()
        Dim Rows As New List(Of String)
        Program.OnUI(Form, Sub()
                               Form.ListLibFiles.Refresh()
                               Dim Entries As Controls.AdvListView.Entries = DirectCast(GetType(Controls.AdvListView.AdvListView3).GetField("MyEntries", Hidden).GetValue(Form.ListLibFiles), Controls.AdvListView.Entries)
                               For Each Row As Controls.AdvListView.Entry In Entries.Entries
                                   If Row IsNot Nothing Then Rows.Add(Row.Cells(0).TextCell.Text & " " & Row.Cells(1).TextCell.Text)
                               Next
                           End Sub)
        Return Rows.ToArray()
    End Function

    ''' <summary>
    ''' Waits for a message box holding a button of this text, presses it and returns the message.
    ''' </summary>
    Public Function Answer(ByVal Form As FormMain, ByVal ButtonText As String, Optional ByVal Seconds As Integer = 20) As String
        Dim Message As String = Nothing
        WaitFor(Function()
                    Program.OnUI(Form, Sub()
                                           For Each Box As Form In Application.OpenForms
                                               If Box.GetType.Name <> "MessageBoxForm" OrElse Not Box.Visible Then Continue For
                                               Dim Buttons() As Button = DirectCast(Box.GetType.GetField("buttons", Hidden).GetValue(Box), Button())
                                               Dim Pressed As Button = Buttons.FirstOrDefault(Function(B) B IsNot Nothing AndAlso B.Text = ButtonText)
                                               If Pressed Is Nothing Then Continue For
                                               Message = CStr(Box.GetType.GetField("msgbox_text", Hidden).GetValue(Box))
                                               Box.BeginInvoke(New MethodInvoker(AddressOf Pressed.PerformClick))
                                           Next
                                       End Sub)
                    Return Message IsNot Nothing
                End Function, Seconds)
        Return Message
    End Function

    ''' <summary>
    ''' The path dialog once it is open, or Nothing.
    ''' </summary>
    Public Function PathDialog(ByVal Form As FormMain) As InputDialog
        Dim Dialog As InputDialog = Nothing
        WaitFor(Function()
                    Program.OnUI(Form, Sub() Dialog = Application.OpenForms.OfType(Of InputDialog).FirstOrDefault(Function(D) D.Visible))
                    Return Dialog IsNot Nothing
                End Function)
        Return Dialog
    End Function

    Public Function DialogButton(ByVal Dialog As InputDialog, ByVal Text As String) As Control
        Return Dialog.Controls.OfType(Of Controls.AdvButton).First(Function(B) B.Text = Text)
    End Function

    ''' <summary>
    ''' Waits until every file of the shared folder has its SHA1 and Tiger tree root.
    ''' </summary>
    Public Function Hashed(ByVal Path As String, ByVal Count As Integer) As Boolean
        Return WaitFor(Function()
                           Dim TheFolder As Library.Folder = LibraryService.GetFolder(Path)
                           If TheFolder Is Nothing OrElse TheFolder.GetItemCount <> Count Then Return False
                           For i As Integer = 0 To Count - 1
                               Dim TheFile As Library.File = DirectCast(TheFolder.GetItemAt(i), Library.File)
                               If TheFile.SHA1 Is Nothing OrElse TheFile.TTR Is Nothing Then Return False
                           Next
                           Return True
                       End Function, 30)
    End Function

End Module
End Namespace
