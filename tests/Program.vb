Imports System.Threading

''' <summary>
''' Starts the program as a user does, through _Module.Main on a thread of its own, and answers
''' the agreement with "I Agree" when it is shown. Discovery.pg2 names only a cache on loopback,
''' so nothing leaves this machine.
''' </summary>
Public Class Program

    Public Shared ReadOnly AppDir As String = IO.Path.GetDirectoryName(GetType(DalbeBex.FormMain).Assembly.Location)
    Public Shared SawAgreement As Boolean
    Private Shared MainThread As Thread

    Public Shared Sub WriteDiscovery(ByVal ParamArray Urls() As String)
        Using W As New IO.BinaryWriter(IO.File.Create(IO.Path.Combine(AppDir, "Discovery.pg2")))
            W.Write(9)
            W.Write(Urls.Length)
            For Each Url As String In Urls
                W.Write(Url) : W.Write(0) : W.Write(0) : W.Write(False)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Returns the main form once its start has set ServicesLoaded and its Load has ended, with
    ''' the Home area shown: Load sets ServicesLoaded a few lines before its end.
    ''' </summary>
    Public Shared Function Start() As DalbeBex.FormMain
        WriteDiscovery("http://127.0.0.1:9/")
        SawAgreement = False
        DalbeBex.FormMain.FormInstance = Nothing
        MainThread = New Thread(AddressOf DalbeBex._Module.Main)
        MainThread.SetApartmentState(ApartmentState.STA)
        MainThread.Start()
        Dim Until As DateTime = Now.AddSeconds(60)
        Do While Now < Until
            Thread.Sleep(100)
            AnswerAgreement()
            Dim Form As DalbeBex.FormMain = DalbeBex.FormMain.FormInstance
            If Form IsNot Nothing AndAlso ServicesLoaded(Form) Then
                ' A call through the form's queue runs only once Load has returned.
                OnUI(Form, Sub()
                           End Sub)
                Return Form
            End If
        Loop
        Throw New TimeoutException("The program did not start.")
    End Function

    Public Shared Function ServicesLoaded(ByVal Form As DalbeBex.FormMain) As Boolean
        Return CBool(GetType(DalbeBex.FormMain).GetField("ServicesLoaded", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form))
    End Function

    Private Shared Sub AnswerAgreement()
        Dim Form As DalbeBex.FormMain = DalbeBex.FormMain.FormInstance
        If Form Is Nothing OrElse Not Form.IsHandleCreated Then Exit Sub
        Form.BeginInvoke(New MethodInvoker(AddressOf ClickIAgree))
    End Sub

    Private Shared Sub ClickIAgree()
        For Each Open As Form In Application.OpenForms
            If TypeOf Open Is DalbeBex.Indemnification Then
                SawAgreement = Open.ClientSize = DalbeBex.FormMain.FormInstance.ClientSize
                DirectCast(Open, DalbeBex.Indemnification).ButtonAccept.PerformClick()
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs Action on the form's thread and waits for it.
    ''' </summary>
    Public Shared Sub OnUI(ByVal Form As DalbeBex.FormMain, ByVal Action As MethodInvoker)
        Form.Invoke(Action)
    End Sub

    ''' <summary>
    ''' Go > Exit without its question: the form's Quit, then waits for Main to return.
    ''' </summary>
    Public Shared Function Quit(ByVal Form As DalbeBex.FormMain) As Boolean
        Form.BeginInvoke(New MethodInvoker(AddressOf Form.Quit))
        Return MainThread.Join(60000)
    End Function

End Class
