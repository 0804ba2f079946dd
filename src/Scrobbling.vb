Imports System.IO

''' <summary>
''' Shared state for a single current track. The one-second timer counts its played time, and the
''' track is scrobbled at most once.
''' </summary>
Friend NotInheritable Class Scrobbling

    Private Const ApiKey As String = "YOUR_API_KEY"
    Private Const ApiSecret As String = "YOUR_API_SECRET"

    Private Shared _scrobbler As Lpfm.LastFmScrobbler.Scrobbler
    Private Shared CurrentTrack As Lpfm.LastFmScrobbler.Track

    Private Shared WithEvents ScrobbleTimer As New Timer()
    Private Shared playedTimeMilliseconds As Double
    Private Shared lastReceivedSignOfLife As Date
    Private Shared SongScrobbled As Boolean
    Private Shared paused As Boolean

    Private Sub New()
        'Do not instanciate
    End Sub

    Public Shared Sub PrepareScrobbling()

        CreateDirectory()
        Authenticate()
        ' Each tick adds this interval to the played time, so 1000 counts one second per tick.
        ScrobbleTimer.Interval = 1000

    End Sub

    Private Shared Sub CreateDirectory()

        Dim rootPathUserData As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "JustScrobble")
        If Not Directory.Exists(rootPathUserData) Then
            Directory.CreateDirectory(rootPathUserData)
        End If

    End Sub

    Private Shared Sub Authenticate()

        Dim sessionKey As String = GetSessionKey()
        _scrobbler = New Lpfm.LastFmScrobbler.Scrobbler(ApiKey, ApiSecret, sessionKey)

    End Sub

    ''' <summary>
    ''' Depending on the data that is received by the communication object it will
    ''' perform further actions like checking if a new song or track number one should
    ''' be scrobbled.
    ''' </summary>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Public Shared Sub StartScrobblingProcedure(data As String)

        ' Messages are matched exactly or by prefix. A ping only refreshes the sign of life and
        ' resumes a paused timer.
        If (data = "zUaFy|Ping") Then
            lastReceivedSignOfLife = DateTime.Now
            If paused Then
                paused = False
                ScrobbleTimer.Start()
            End If
        ElseIf (data.Contains("yxQFz|")) Then
            ' Cached tracks are retried before CurrentTrack is replaced. ScrobbleCachedTracks
            ' swaps CurrentTrack while it works and restores it afterwards.
            ScrobbleCachedTracks()
            CurrentTrack = GetTrackInformation(data)
            ' Tracks under 30 seconds, or without artist or title, are not announced, and are marked
            ' as scrobbled so the timer never sends them.
            If CurrentTrack.Duration < TimeSpan.FromSeconds(30) OrElse Not ValidateTrack(CurrentTrack) Then
                SongScrobbled = True
                Exit Sub
            End If
            SongScrobbled = False
            Try
                _scrobbler.NowPlaying(CurrentTrack)
            Catch ex As Lpfm.LastFmScrobbler.Api.LastFmApiException
                ' Error code 9: the stored key is cleared, so Authenticate asks for credentials and
                ' builds a new scrobbler from the newly requested key.
                If ex.Message.Contains("Error code = 9") Then
                    SessionKeyHandling.StoreSessionKey(String.Empty)
                    Authenticate()
                End If
            Catch ex As InvalidOperationException
                'Do not scrobble due to outdated cache file
            End Try
            ' Restarting resets the tick phase, so played time and sign of life start from zero
            ' for the new track.
            ScrobbleTimer.Stop()
            lastReceivedSignOfLife = DateTime.Now
            playedTimeMilliseconds = 0
            ScrobbleTimer.Start()
            AppContext.SwitchToColorIcon()
        ElseIf (data = "4xt3d|Paused") Then
            paused = True
            ScrobbleTimer.Stop()
        ElseIf IsStopMessage(data) Then
            ScrobbleTimer.Stop()
            playedTimeMilliseconds = 0
            AppContext.SwitchToGreyScaleIcon()
        End If

    End Sub

    Private Shared Function IsStopMessage(data As String) As Boolean

        Return data = "tqvLq|Stopped" OrElse data = "IKmf7|WinampQuit"

    End Function

    ''' <summary>
    ''' First checks if a session key is already present,
    ''' if there is no session key or deserialization fails, then it is asked for credentials
    ''' and a session key will be requested and saved.
    ''' </summary>
    ''' <returns>Session key as a string or an empty string.</returns>
    ''' <remarks></remarks>
    Private Shared Function GetSessionKey() As String

        Dim sessionKey As String = SessionKeyHandling.GetStoredSessionKey()
        Dim answer As DialogResult = DialogResult.Yes

        If String.IsNullOrEmpty(sessionKey) Then
            'No session key exists, so a new one has to be retrieved.
            Dim scrobbler As New Lpfm.LastFmScrobbler.Scrobbler(ApiKey, ApiSecret, Nothing)

            ' Loops until a key is obtained or the user declines to retry after an API error.
            While String.IsNullOrEmpty(sessionKey) AndAlso answer = DialogResult.Yes
                Try
                    Using Form As New FrmUserCredentials()
                        Dim dr As DialogResult = Form.ShowDialog()

                        If dr = DialogResult.Cancel Then
                            Environment.Exit(0)
                        End If

                        sessionKey = scrobbler.GetMobileSession(New Lpfm.LastFmScrobbler.UserCredentials() With {
                                                   .Username = Form.TxtUsername.Text,
                                                   .Password = Form.TxtPassword.Text})

                        ' The key is stored right away, so later starts skip the dialog.
                        SessionKeyHandling.StoreSessionKey(sessionKey)
                    End Using
                Catch ex As Lpfm.LastFmScrobbler.Api.LastFmApiException
                    MessageBox.Show(ex.Message)
                    answer = MessageBox.Show("Do you want to try again to login?", "Approval", MessageBoxButtons.YesNo)
                End Try
            End While
        End If

        ' Empty when the user declines to retry.
        Return sessionKey
    End Function

    Public Shared Function GetTrackInformation(data As String) As Lpfm.LastFmScrobbler.Track

        ' Fields: 1 is the duration in ms, 2 the title, 3 the artist, 4 the album, 5 the track
        ' number and the optional 6 the start time. Fewer than six fields throws. For example,
        ' "x|180000|T|A|B|3/12" gives 180 s and track 3.
        Dim trackInformation As String() = Split(data, "|")
        Dim newTrack As New Lpfm.LastFmScrobbler.Track()
        newTrack.AlbumName = trackInformation(4)
        newTrack.ArtistName = trackInformation(3)
        newTrack.TrackName = trackInformation(2)
        newTrack.Duration = TimeSpan.FromMilliseconds(CInt(trackInformation(1)))
        ' An empty seventh field leaves WhenStartedPlaying unset.
        If trackInformation.Length > 6 Then
            If Not String.IsNullOrEmpty(trackInformation(6)) Then
                newTrack.WhenStartedPlaying = CDate(trackInformation(6))
            End If
        Else
            newTrack.WhenStartedPlaying = DateTime.Now
        End If

        If Not String.IsNullOrEmpty(trackInformation(5)) Then
            If IsNumeric(trackInformation(5)) Then
                newTrack.TrackNumber = CInt(trackInformation(5))
            ElseIf trackInformation(5).Contains("/") Then
                Dim secondSplit As String() = Split(trackInformation(5), "/")
                If IsNumeric(secondSplit(0)) Then
                    newTrack.TrackNumber = CInt(secondSplit(0))
                End If
            End If
        End If

        Return newTrack
    End Function


    Private Shared Sub ScrobbleTimer_Tick(sender As Object, e As EventArgs) Handles ScrobbleTimer.Tick
        ' If no message arrives for over 30 seconds, counting stops and the icon turns grey.
        If (DateTime.Now - lastReceivedSignOfLife).TotalSeconds > 30 Then
            ScrobbleTimer.Stop()
            playedTimeMilliseconds = 0
            AppContext.SwitchToGreyScaleIcon()
            Exit Sub
        End If

        ' A track already in the cache is not counted again, so it is not queued or sent twice.
        If SongScrobbled OrElse IsNothing(CurrentTrack) OrElse Cache.CachedTracks.Contains(CurrentTrack) Then
            Exit Sub
        End If
        playedTimeMilliseconds += ScrobbleTimer.Interval

        ' The threshold is half the duration or 240000 ms, whichever comes first. A 10-minute
        ' track scrobbles after 240 ticks; a 3-minute track scrobbles after 91 ticks, because
        ' 90000 is not greater than 90000.
        If playedTimeMilliseconds > CurrentTrack.Duration.TotalMilliseconds / 2 OrElse playedTimeMilliseconds > 240000 Then
            'Scrobble
            If ScrobbleCachedTracks() Then
                Scrobble(False)
            Else
                Cache.AddTrack(CurrentTrack)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Scrobbles CurrentTrack. Returns False for error code 9, 11 or 16 and for network failures;
    ''' other API errors are rethrown. A cached track is never added to the cache again.
    ''' </summary>
    Private Shared Function Scrobble(isCachedTrack As Boolean) As Boolean
        Try
            _scrobbler.Scrobble(CurrentTrack)
            SongScrobbled = True
        Catch ex As Lpfm.LastFmScrobbler.Api.LastFmApiException
            If ex.Message.Contains("Error code = 9") Then
                SessionKeyHandling.StoreSessionKey(String.Empty)
                Authenticate()
                Return False
                'Try it again in the next iteration of the timer.
            ElseIf ex.Message.Contains("Error code = 11") OrElse ex.Message.Contains("Error code = 16") Then
                'Service temporarily unavailable. Try it again later. OR The service is offline. Try again later.
                If Not isCachedTrack Then
                    Cache.AddTrack(CurrentTrack)
                End If
                Return False
            Else
                Throw
            End If
        Catch ex As Net.WebException
            'Exceptions like No internet connection available
            If Not isCachedTrack Then
                Cache.AddTrack(CurrentTrack)
            End If
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends cached tracks in order and stops at the first failure. Tracks failing ValidateTrack
    ''' are dropped without being sent. Returns True when the cache is empty or all tracks were
    ''' sent.
    ''' </summary>
    Private Shared Function ScrobbleCachedTracks() As Boolean

        If Cache.CachedTracks.Count = 0 Then
            Return True
        End If

        Dim cTrack As Lpfm.LastFmScrobbler.Track = CurrentTrack
        Dim scrobbledTracks As New List(Of DateTime)
        Dim success As Boolean
        success = True
        Try
            For i As Integer = 0 To Cache.CachedTracks.Count - 1
                If Not ValidateTrack(Cache.CachedTracks(i)) Then
                    ' Every cached track needs WhenStartedPlaying set, otherwise .Value throws.
                    scrobbledTracks.Add(Cache.CachedTracks(i).WhenStartedPlaying.Value)
                    Continue For
                End If
                CurrentTrack = Cache.CachedTracks(i)
                If Scrobble(True) Then
                    scrobbledTracks.Add(Cache.CachedTracks(i).WhenStartedPlaying.Value)
                Else
                    'The Track still can not be scrobbled for whatever reason.
                    success = False
                    Exit For
                End If
            Next
        Finally
            ' Runs in Finally, so tracks already sent leave the cache even if Scrobble rethrows.
            ' They are looked up by start time because each removal shifts the indices.
            For i As Integer = 0 To scrobbledTracks.Count - 1
                Cache.RemoveTrack(GetIndexOfTrack(scrobbledTracks(i)))
            Next
        End Try
        'Setting the current track back to the current one.
        CurrentTrack = cTrack

        Return success
    End Function

    ''' <summary>
    ''' Throws InvalidOperationException when no cached track has this start time. Duplicate start
    ''' times always match the first one.
    ''' </summary>
    Private Shared Function GetIndexOfTrack(searchedWhenStartedPlaying As DateTime) As Integer
        For i As Integer = 0 To Cache.CachedTracks.Count - 1
            If Cache.CachedTracks(i).WhenStartedPlaying = searchedWhenStartedPlaying Then
                Return i
            End If
        Next

        Throw New InvalidOperationException("No result")
    End Function

    Private Shared Function ValidateTrack(track As Lpfm.LastFmScrobbler.Track) As Boolean
        ' Nothing also counts as empty in VB string comparison; whitespace-only names pass.
        If track.ArtistName = String.Empty OrElse track.TrackName = String.Empty Then
            Return False
        End If

        Return True

    End Function

End Class
