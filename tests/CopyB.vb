Imports System.Net
Imports DalbeBex

''' <summary>
''' A second copy of the program on an address of its own (a copy will not download from its own),
''' with the hub stand-in both copies use. A veth pair joins this namespace, where the test's copy A
''' and the hub are (10.77.0.1), to a network namespace made for copy B (10.77.0.2). B runs as a
''' process of its own from an app folder of its own: it shares a folder of three files (its
''' Settings.pg2 names it), finds the hub in its ConHubs.pg2, and its agreement is answered with
''' xdotool as a user would. With Blocked, another socket holds B's TCP port, so nothing can connect
''' to B (a firewall) while B still connects out. Dispose ends B and the hub and removes the
''' namespace and its veth pair.
''' </summary>
Public Class CopyB
    Implements IDisposable

    Public Shared ReadOnly Hub As New IPEndPoint(IPAddress.Parse("10.77.0.1"), 46560)
    Public Const Port As Integer = 26561
    Public ReadOnly Names() As String = {"walrus song.mp3", "walrus film.avi", "walrus notes.txt"}
    Public ReadOnly Sizes() As Integer = {150000, 90000, 210000}
    Public ReadOnly Shares As String = IO.Path.Combine(IO.Path.GetTempPath, "dbxb-shares" & Process.GetCurrentProcess.Id)
    Public HubStandIn As StandIn
    Private ReadOnly NS As String = "dbxb" & Process.GetCurrentProcess.Id
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "dbxb-app" & Process.GetCurrentProcess.Id)
    Private B, Holder As Process
    Private Clicked As Boolean

    Public Sub New()
        Me.New(False)
    End Sub

    Protected Sub New(ByVal Blocked As Boolean)
        Try
            Run("ip", "netns add " & NS)
            Run("ip", "link add dbxa type veth peer name eth0 netns " & NS)
            Run("ip", "addr add 10.77.0.1/24 dev dbxa")
            Run("ip", "link set dbxa up")
            Run("ip", "-n " & NS & " addr add 10.77.0.2/24 dev eth0")
            Run("ip", "-n " & NS & " link set eth0 up")
            Run("ip", "-n " & NS & " link set lo up")
            HubStandIn = New StandIn("Hub.exe", Hub.ToString)

            For Each Dir As String In {Folder, Shares}
                If IO.Directory.Exists(Dir) Then IO.Directory.Delete(Dir, True)
                IO.Directory.CreateDirectory(Dir)
            Next
            Dim Random As New Random(5)
            For i As Integer = 0 To 2
                Dim Bytes(Sizes(i) - 1) As Byte
                Random.NextBytes(Bytes)
                IO.File.WriteAllBytes(IO.Path.Combine(Shares, Names(i)), Bytes)
            Next
            For Each Name As String In {"DalbeBex.exe", "DalbeBex.exe.config", "OpenNETCF.dll", "SgmlReaderDll.dll", "libcoredll.so", "libDalbeBex.so", "libUPNP.so"}
                IO.File.Copy(IO.Path.Combine(Program.AppDir, Name), IO.Path.Combine(Folder, Name))
            Next
            Using W As New IO.BinaryWriter(IO.File.Create(IO.Path.Combine(Folder, "Settings.pg2")))
                W.Write(3)
                W.Write("Library.SharedFolders") : W.Write(Shares & ",")
                W.Write("NetCore.Port") : W.Write(Port.ToString)
            End Using
            Using W As New IO.BinaryWriter(IO.File.Create(IO.Path.Combine(Folder, "ConHubs.pg2")))
                W.Write(1) : W.Write(Now.ToString) : W.Write(Hub.ToString) : W.Write(Now.ToString)
            End Using
            Using W As New IO.BinaryWriter(IO.File.Create(IO.Path.Combine(Folder, "Discovery.pg2")))
                W.Write(9) : W.Write(1) : W.Write("http://127.0.0.1:9/") : W.Write(0) : W.Write(0) : W.Write(False)
            End Using

            If Blocked Then Holder = Start("python3", "-c ""import socket,time; s=socket.socket(); s.bind(('', " & Port & ")); time.sleep(3600)""")
            B = Start("mono", "DalbeBex.exe")
            ' The agreement, then B's link to the hub with its files in its query table.
            Use.WaitFor(Function() Agree(), 60, "B showed no agreement")
            If Not User.WaitFor(Function() Text.RegularExpressions.Regex.IsMatch(HubStandIn.Log, "QHT: [1-9]"), 60) Then Throw New TimeoutException("B did not join the hub: " & HubStandIn.Log)
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Private Shared Function Run(ByVal Exe As String, ByVal Args As String) As String
        Dim Info As New ProcessStartInfo(Exe, Args)
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Info.RedirectStandardError = True
        Using P As Process = Process.Start(Info)
            Dim Output As String = P.StandardOutput.ReadToEnd()
            P.WaitForExit()
            Return Output
        End Using
    End Function

    ''' <summary>
    ''' A process in B's namespace, from B's folder.
    ''' </summary>
    Private Function Start(ByVal Exe As String, ByVal Args As String) As Process
        Dim Info As New ProcessStartInfo("ip", "netns exec " & NS & " " & Exe & " " & Args)
        Info.UseShellExecute = False
        Info.WorkingDirectory = Folder
        Return Process.Start(Info)
    End Function

    ''' <summary>
    ''' Clicks "I Agree", bottom left in B's 240 x 268 "Share Responsibly" window, while it shows; True
    ''' once it has gone.
    ''' </summary>
    Private Function Agree() As Boolean
        Dim Window As String = Run("xdotool", "search --name ""^Share Responsibly$""").Trim
        If Window = "" Then Return Clicked
        Run("xdotool", "mousemove --window " & Window.Split(CChar(vbLf))(0) & " 56 253 click 1")
        Clicked = True
        Return False
    End Function

    Public Function Path(ByVal i As Integer) As String
        Return IO.Path.Combine(Shares, Names(i))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each P As Process In {B, Holder}
            If P IsNot Nothing AndAlso Not P.HasExited Then P.Kill()
            If P IsNot Nothing Then P.WaitForExit(10000)
        Next
        If HubStandIn IsNot Nothing Then HubStandIn.Dispose()
        Run("ip", "netns del " & NS)
        Run("ip", "link del dbxa")
        For Each Dir As String In {Folder, Shares}
            If IO.Directory.Exists(Dir) Then IO.Directory.Delete(Dir, True)
        Next
        ' Copy A's hub cache (SearchTests.StartA) names the hub that is gone now.
        IO.File.Delete(IO.Path.Combine(Program.AppDir, "ConHubs.pg2"))
    End Sub

End Class
