Imports System.Reflection

''' <summary>
''' What a user does on the running program: taps a shown control by its text, types into the
''' open input dialog, taps a list row, reads and closes a message box. Taps go through
''' BeginInvoke, so a tap that opens a modal dialog does not block the test.
''' </summary>
Public Class User

    Public Shared Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 30) As Boolean
        Dim Until As DateTime = Now.AddSeconds(Seconds)
        Do
            If Condition() Then Return True
            If Now > Until Then Return False
            Threading.Thread.Sleep(100)
        Loop
    End Function

    Private Shared Function Find(ByVal Parent As Control, ByVal Text As String) As Control
        For Each Child As Control In Parent.Controls
            If Child.Visible AndAlso Child.Text = Text AndAlso Not TypeOf Child Is TextBox Then Return Child
            Dim Inner As Control = Find(Child, Text)
            If Inner IsNot Nothing Then Return Inner
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The shown control with this text in the newest open form that has one.
    ''' </summary>
    Private Shared Function Shown(ByVal Form As Form, ByVal Text As String) As Control
        Dim Found As Control = Nothing
        Form.Invoke(Sub()
                        For I As Integer = Application.OpenForms.Count - 1 To 0 Step -1
                            If Not Application.OpenForms(I).Visible Then Continue For
                            Found = Find(Application.OpenForms(I), Text)
                            If Found IsNot Nothing Then Exit For
                        Next
                    End Sub)
        Return Found
    End Function

    Public Shared Sub Tap(ByVal Form As Form, ByVal Text As String)
        Dim Target As Control = Nothing
        Assert.True(WaitFor(Function()
                                Target = Shown(Form, Text)
                                Return Target IsNot Nothing AndAlso Target.Enabled
                            End Function), "No control """ & Text & """ shown")
        Dim OnClick As MethodInfo = GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance)
        Form.BeginInvoke(Sub() OnClick.Invoke(Target, New Object() {EventArgs.Empty}))
    End Sub

    ''' <summary>
    ''' Waits for the input dialog and replaces its text.
    ''' </summary>
    Public Shared Sub Type(ByVal Form As Form, ByVal Text As String)
        Assert.True(WaitFor(Function()
                                Dim Done As Boolean
                                Form.Invoke(Sub()
                                                For Each Open As Form In Application.OpenForms
                                                    If TypeOf Open Is DalbeBex.InputDialog AndAlso Open.Visible Then
                                                        DirectCast(Open, DalbeBex.InputDialog).Text = Text
                                                        Done = True
                                                    End If
                                                Next
                                            End Sub)
                                Return Done
                            End Function), "No input dialog")
    End Sub

    ''' <summary>
    ''' Taps the list's row Index (rows drawn from the top).
    ''' </summary>
    Public Shared Sub TapRow(ByVal Form As Form, ByVal List As Control, ByVal Index As Integer)
        Dim OnMouseDown As MethodInfo = GetType(DalbeBex.Controls.AdvListView.AdvListView3).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim Row As Integer = DalbeBex._Module.Scale.Y(30)
        Form.Invoke(Sub() OnMouseDown.Invoke(List, New Object() {New MouseEventArgs(MouseButtons.Left, 1, 10, Row * Index + Row \ 2, 0)}))
    End Sub

    ''' <summary>
    ''' Waits for a message box, closes it and returns its text ("" when none came).
    ''' </summary>
    Public Shared Function Message(ByVal Form As Form, Optional ByVal Seconds As Integer = 20) As String
        Dim Text As String = ""
        WaitFor(Function()
                    Form.Invoke(Sub()
                                    For Each Open As Form In Application.OpenForms
                                        If Open.GetType.Name = "MessageBoxForm" Then
                                            Dim Field As FieldInfo = Open.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                            Text = If(Field Is Nothing, Open.Text, CStr(Field.GetValue(Open)))
                                            Open.Close()
                                            Exit For
                                        End If
                                    Next
                                End Sub)
                    Return Text <> ""
                End Function, Seconds)
        Return Text
    End Function

End Class
