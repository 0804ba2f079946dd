Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' The built program, run as the user starts it, against the Last.fm stand-in. Its session key is
''' fetched and stored the way Scrobbling.GetSessionKey does, so the start skips the login dialog.
''' </summary>
Public Class RunningProgram
    Implements IDisposable

    Private Const ApiUrl As String = "http://127.0.0.1:18123/2.0/"
    Public Shared ReadOnly BinFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly lines As New List(Of String)
    Private standIn As Process
    Private ReadOnly trayer As Process = Process.Start("trayer", "--edge top --align right --widthtype request --height 24")
    Public Program As Process
    Public SessionKey As String
    Public ReadOnly CachePath As String = Path.Combine(TestHome.Folder, "data", "JustScrobble", "Cache")

    Public Sub New()
        Environment.SetEnvironmentVariable("LASTFM_API_URL", ApiUrl)
        StartStandIn()
        SessionKey = New Lpfm.LastFmScrobbler.Scrobbler("key", "secret", Nothing).GetMobileSession(
            New Lpfm.LastFmScrobbler.UserCredentials With {.Username = "tester", .Password = "pw"})
        SessionKeyHandling.StoreSessionKey(SessionKey)
        ' A track left in the cache by an earlier run is read at start and sent first.
        File.WriteAllText(CachePath, "yxQFz|40000|Seeded|Artist|Album|1|" & DateTime.Now.AddHours(-1).ToString() & Environment.NewLine)
        StartProgram()
    End Sub

    Public Sub StartStandIn()
        standIn = Start(Path.Combine(BinFolder, "LastFmService.exe"), ApiUrl & " " & Path.Combine(TestHome.Folder, "lastfm") & " tester:pw")
        ' Lines of an earlier stand-in stay, so this one's start is told by its own output.
        Dim listening As New ManualResetEventSlim()
        AddHandler standIn.OutputDataReceived, Sub(sender, e)
                                                   SyncLock lines
                                                       If e.Data IsNot Nothing Then lines.Add(e.Data)
                                                   End SyncLock
                                                   If e.Data?.StartsWith("Last.fm stand-in listening") Then listening.Set()
                                               End Sub
        standIn.BeginOutputReadLine()
        Assert.True(listening.Wait(20000))
    End Sub

    Public Sub StopStandIn()
        standIn.Kill()
        standIn.WaitForExit()
    End Sub

    Public Sub StartProgram()
        Program = Start(Path.Combine(BinFolder, "JustScrobble.exe"), "")
        Dim deadline = DateTime.Now.AddSeconds(30)
        Do Until Send("zUaFy|Ping")
            Assert.True(DateTime.Now < deadline AndAlso Not Program.HasExited, "The program takes no messages.")
            Thread.Sleep(200)
        Loop
    End Sub

    Public Shared Function Start(exe As String, arguments As String, Optional dataFolder As String = Nothing) As Process
        Dim info As New ProcessStartInfo("mono", exe & " " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        If dataFolder IsNot Nothing Then info.EnvironmentVariables("XDG_DATA_HOME") = dataFolder
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' Sends one message as the Winamp plug-in does; False when nothing listens.
    ''' </summary>
    Public Shared Function Send(message As String) As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", 13001)
                Dim bytes = Encoding.UTF8.GetBytes(message)
                client.GetStream().Write(bytes, 0, bytes.Length)
            End Using
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the tray icon's menu (trayer puts it at the top right) and clicks the item at this height.
    ''' </summary>
    Public Shared Sub ClickTrayMenu(itemY As Integer)
        Xdotool("mousemove 1010 11 click 3")
        Thread.Sleep(1000)
        Xdotool("mousemove 880 " & itemY & " click 1")
        Thread.Sleep(1000)
    End Sub

    Public Shared Sub Xdotool(arguments As String)
        Using xdotool = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False})
            If Not xdotool.WaitForExit(15000) Then xdotool.Kill()
        End Using
    End Sub

    ''' <summary>
    ''' The lines the stand-in printed for the calls it took, in order.
    ''' </summary>
    Public Function Calls() As List(Of String)
        SyncLock lines
            Return New List(Of String)(lines)
        End SyncLock
    End Function

    Public Function WaitFor(found As Func(Of String, Boolean), seconds As Integer) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until Calls().Any(found)
            If DateTime.Now > deadline Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Program.HasExited Then Program.Kill()
        StopStandIn()
        trayer.Kill()
        Directory.Delete(TestHome.Folder, True)
    End Sub
End Class
