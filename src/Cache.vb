' Keeps the list of cached tracks in memory and mirrors it to a text file under local application
' data, one track per line. AddTrack appends a single line, while RemoveTrack rewrites the whole
' file from the list. ReadCache parses each line back with Scrobbling.GetTrackInformation, the
' same parser used for plugin messages, which is why TrackToString writes lines in the plugin's
' message format.
Imports Lpfm.LastFmScrobbler
Imports System.Text
Imports System.IO

Friend NotInheritable Class Cache
    Private Shared _CachedTracks As New List(Of Track)
    Private Shared pathCache As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "JustScrobble", "Cache")

    Private Sub New()
    End Sub

    Private Shared Sub WriteCache()
        ' CreateText overwrites the file and writes UTF-8, which matches the encoding ReadCache
        ' uses.
        Using sw As StreamWriter = File.CreateText(pathCache)
            For i = 0 To _CachedTracks.Count - 1
                sw.WriteLine(TrackToString(_CachedTracks(i)))
            Next

            sw.Flush()
        End Using
    End Sub

    Private Shared Sub AppendToCache(track As Track)
        ' AppendText creates the file if it does not exist yet.
        Using sw As StreamWriter = File.AppendText(pathCache)
            sw.WriteLine(TrackToString(track))

            sw.Flush()
        End Using
    End Sub

    Public Shared Sub ReadCache()
        If Not File.Exists(pathCache) Then
            Return
        End If

        Dim lines As String() = File.ReadAllLines(pathCache, Encoding.UTF8)

        ' Lines are added to whatever the list already holds, so a second call duplicates every
        ' entry.
        For i = 0 To lines.Length - 1
            _CachedTracks.Add(Scrobbling.GetTrackInformation(lines(i)))
        Next
    End Sub

    Public Shared Sub AddTrack(track As Track)
        _CachedTracks.Add(track)

        AppendToCache(track)
    End Sub

    Public Shared Sub RemoveTrack(index As Integer)
        ' An out-of-range index throws here, before the file is touched.
        _CachedTracks.RemoveAt(index)

        WriteCache()
    End Sub

    ''' <summary>
    ''' Fields are joined with "|" after the marker; for example, a 215-second track with number 3
    ''' gives "yxQFz|215000|name|artist|album|3|" followed by the start time.
    ''' </summary>
    Private Shared Function TrackToString(track As Track) As String
        Dim stringBuilder As New StringBuilder()

        'This magic phrase is the identifier of the JustScrobbleWinamp-Plugin to send the track-information in this format.
        stringBuilder.Append("yxQFz|")
        stringBuilder.Append(track.Duration.TotalMilliseconds)
        stringBuilder.Append("|")
        stringBuilder.Append(track.TrackName)
        stringBuilder.Append("|")
        stringBuilder.Append(track.ArtistName)
        stringBuilder.Append("|")
        stringBuilder.Append(track.AlbumName)
        stringBuilder.Append("|")
        stringBuilder.Append(track.TrackNumber)
        stringBuilder.Append("|")
        stringBuilder.Append(track.WhenStartedPlaying)

        Return stringBuilder.ToString()
    End Function

    ''' <summary>
    ''' Returns the live list rather than a copy, and changes made through it are not written to the
    ''' file.
    ''' </summary>
    Public Shared ReadOnly Property CachedTracks() As List(Of Track)
        Get
            Return _CachedTracks
        End Get
    End Property
End Class
