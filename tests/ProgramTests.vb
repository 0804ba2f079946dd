Imports System.Threading

''' <summary>
''' The jobs as a user meets them: plug-in messages over 127.0.0.1:13001, and the calls the Last.fm
''' stand-in takes. Each test uses its own track titles and ends with the track stopped.
''' </summary>
Public Class ProgramTests
    Implements IClassFixture(Of RunningProgram)

    Private ReadOnly running As RunningProgram

    Public Sub New(running As RunningProgram)
        Me.running = running
    End Sub

    ''' <summary>
    ''' The trailing " |" ends the title field, so a title cannot match a longer title that begins
    ''' with it.
    ''' </summary>
    Private Shared Function Call_(method As String, title As String) As Func(Of String, Boolean)
        Return Function(line) line.StartsWith(method & " | tester | Artist | " & title & " |")
    End Function

    <Fact>
    Public Sub StartsWithTheStoredKeyAndTakesPluginMessages()
        ' The fixture stored this key before the start, so the program starts without the login
        ' dialog.
        Assert.Equal(running.SessionKey, SessionKeyHandling.GetStoredSessionKey())
        Assert.False(running.Program.HasExited)
        Assert.True(RunningProgram.Send("zUaFy|Ping"))
    End Sub

    <Fact>
    Public Sub RefusesToStartWithoutTheScrobblerLibrary()
        Dim folder = Path.Combine(TestHome.Folder, "without-library")
        Directory.CreateDirectory(folder)
        ' Only the exe is copied, without the library beside it, so the program shows an Error
        ' dialog, which Return closes, and exits with code 1.
        File.Copy(Path.Combine(RunningProgram.BinFolder, "JustScrobble.exe"), Path.Combine(folder, "JustScrobble.exe"), True)
        Using program = RunningProgram.Start(Path.Combine(folder, "JustScrobble.exe"), "")
            RunningProgram.Xdotool("search --sync --name ^Error$ windowfocus %1 sleep 0.5 key Return")
            Assert.True(program.WaitForExit(10000))
            Assert.Equal(1, program.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub CancelInTheLoginDialogAtStartEndsTheProgram()
        Dim folder = Path.Combine(TestHome.Folder, "without-key")
        Directory.CreateDirectory(folder)
        ' XDG_DATA_HOME points to an empty folder, so no key is found and the login dialog opens;
        ' Cancel there exits with code 0.
        Using program = RunningProgram.Start(Path.Combine(RunningProgram.BinFolder, "JustScrobble.exe"), "", folder)
            RunningProgram.Xdotool("search --sync --name ""^Cancel$"" mousemove --window %1 5 5 sleep 0.5 click 1")
            Assert.True(program.WaitForExit(10000))
            Assert.Equal(0, program.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub AsksForANewKeyWhenLastFmRefusesTheStoredOne()
        running.StopStandIn()
        File.Delete(Path.Combine(TestHome.Folder, "lastfm", "sessions"))
        running.StartStandIn()
        ' Half of this 30-second track is 15 seconds, well inside the 30-second wait for its
        ' scrobble.
        RunningProgram.Send("yxQFz|30000|Relogin|Artist|Album|1")
        RunningProgram.Xdotool("search --sync --name ""^Login to last.fm$"" mousemove --window %1 20 20 sleep 0.5 type tester")
        RunningProgram.Xdotool("key Tab sleep 0.3 type pw")
        RunningProgram.Xdotool("key Return")
        Assert.True(running.WaitFor(Call_("track.scrobble", "Relogin"), 30))
        RunningProgram.Send("tqvLq|Stopped")
        Dim renewedKey = SessionKeyHandling.GetStoredSessionKey()
        Assert.NotEqual(running.SessionKey, renewedKey)
        ' Later tests compare against the key stored now.
        running.SessionKey = renewedKey
    End Sub

    <Fact>
    Public Sub StartWithWindowsTogglesTheRunValue()
        Dim values = Path.Combine(TestHome.Folder, TestHome.RunKeyFolder, "values.xml")
        Dim written = Function() File.Exists(values) AndAlso File.ReadAllText(values).Contains("""JustScrobble""")
        ' At height 24 the item writes the JustScrobble value into Mono's registry files; a second
        ' click removes it.
        RunningProgram.ClickTrayMenu(24)
        Assert.True(written())
        RunningProgram.ClickTrayMenu(24)
        Assert.False(written())
    End Sub

    <Fact>
    Public Sub ExitEndsTheProgramAndItsListener()
        ' After Exit nothing listens on port 13001 any more, and StartProgram restarts the program
        ' for the tests that follow.
        RunningProgram.ClickTrayMenu(75)
        Assert.True(running.Program.WaitForExit(10000))
        Assert.Equal(0, running.Program.ExitCode)
        Assert.False(RunningProgram.Send("zUaFy|Ping"))
        running.StartProgram()
    End Sub

    <Fact>
    Public Sub AnnouncesTracksOfThirtySecondsWithArtistAndTitle()
        ' A connection that the plug-in resets before its message is read leaves the program running.
        Dim reset As New Net.Sockets.TcpClient("127.0.0.1", 13001)
        reset.GetStream().Write({65}, 0, 1)
        ' A zero linger time makes Close reset the connection after the single byte instead of
        ' closing it in order.
        reset.Client.LingerState = New Net.Sockets.LingerOption(True, 0)
        reset.Client.Close()
        Thread.Sleep(1000)
        Assert.False(running.Program.HasExited)
        ' The album makes the message longer than one read of the program's 1025-byte buffer.
        RunningProgram.Send("yxQFz|60000|Announced|Artist|" & New String("L"c, 1100) & "|1")
        Assert.True(running.WaitFor(Call_("track.updateNowPlaying", "Announced"), 10))
        ' Neither is scrobbled either, though the time played of the track before counts past half.
        RunningProgram.Send("yxQFz|60000|No Artist||Album|3")
        RunningProgram.Send("yxQFz|29000|Too Short|Artist|Album|2")
        ' 17 seconds pass the 14.5-second half of the 29-second track, which is still never
        ' scrobbled because it is shorter than 30 seconds.
        Thread.Sleep(17000)
        RunningProgram.Send("tqvLq|Stopped")
        Assert.DoesNotContain(running.Calls(), Function(line) line.Contains("Too Short") OrElse line.Contains("No Artist"))
    End Sub

    <Fact>
    Public Sub ScrobblesOnceAfterHalfTheTrackAndNotWhilePaused()
        Dim scrobbled = Call_("track.scrobble", "Counted")
        ' 4 seconds played, then 14 seconds paused: if the pause were counted, the 18 seconds
        ' would already pass the 15-second half.
        RunningProgram.Send("yxQFz|30000|Counted|Artist|Album|1")
        Thread.Sleep(4000)
        RunningProgram.Send("4xt3d|Paused")
        Thread.Sleep(14000)
        Assert.False(running.Calls().Any(scrobbled), "Counted on while paused.")
        ' From the Ping on, the test expects played time to count again: 4 + 6 = 10 seconds is
        ' still under half, so the scrobble may come only in the following wait.
        RunningProgram.Send("zUaFy|Ping")
        Thread.Sleep(6000)
        Assert.False(running.Calls().Any(scrobbled), "Scrobbled before half the track was played.")
        Assert.True(running.WaitFor(scrobbled, 12))
        ' The extra 3 seconds give a second scrobble of the same track time to show up before the
        ' count is checked.
        Thread.Sleep(3000)
        RunningProgram.Send("tqvLq|Stopped")
        Assert.Equal(1, running.Calls().Where(scrobbled).Count())
    End Sub

    <Fact>
    Public Sub CachesScrobblesWhileLastFmIsUnreachableAndSendsThemFirst()
        running.StopStandIn()
        Try
            ' The track number 3/12 is cached as 3, followed by a start time, so the loop waits
            ' for that prefix in the cache file.
            RunningProgram.Send("yxQFz|30000|Offline|Artist|Album|3/12")
            Dim deadline = DateTime.Now.AddSeconds(25)
            Do Until File.ReadAllText(running.CachePath).Contains("yxQFz|30000|Offline|Artist|Album|3|")
                Assert.True(DateTime.Now < deadline, "The scrobble was not cached.")
                Thread.Sleep(500)
            Loop
            RunningProgram.Send("tqvLq|Stopped")
        Finally
            running.StartStandIn()
        End Try
        RunningProgram.Send("yxQFz|60000|Back|Artist|Album|1")
        Assert.True(running.WaitFor(Call_("track.updateNowPlaying", "Back"), 10))
        RunningProgram.Send("tqvLq|Stopped")
        Dim calls = running.Calls()
        Dim offline = calls.FindIndex(AddressOf Call_("track.scrobble", "Offline").Invoke)
        ' The Seeded track that the fixture left in the cache goes out before Offline, and Offline
        ' goes out before Back is announced, so cached tracks are sent in the order they were
        ' cached and ahead of new calls.
        Assert.InRange(calls.FindIndex(AddressOf Call_("track.scrobble", "Seeded").Invoke), 0, offline - 1)
        Assert.InRange(offline, 0, calls.FindIndex(AddressOf Call_("track.updateNowPlaying", "Back").Invoke) - 1)
        ' After sending, the cache file is emptied but kept.
        Assert.Equal("", File.ReadAllText(running.CachePath))
    End Sub
End Class
