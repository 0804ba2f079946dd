' Stand-in for the LPFM Last.fm Scrobbler library's client: it POSTs to the Last.fm 2.0 web API
' at LASTFM_API_URL (the real service where that is unset) and reads its <lfm> replies.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Public Class Scrobbler
    Private ReadOnly apiKey As String
    Private ReadOnly apiSecret As String
    Private ReadOnly sessionKey As String

    Public Sub New(apiKey As String, apiSecret As String, sessionKey As String)
        Me.apiKey = apiKey
        Me.apiSecret = apiSecret
        Me.sessionKey = sessionKey
    End Sub

    Public Function GetMobileSession(credentials As UserCredentials) As String
        Dim reply = Post("auth.getMobileSession", New NameValueCollection From {
                         {"username", credentials.Username}, {"password", credentials.Password}})
        Return reply.SelectSingleNode("/lfm/session/key").InnerText
    End Function

    ''' <summary>
    ''' Its caller catches no network failure, so an unreachable service only skips the announcement.
    ''' </summary>
    Public Sub NowPlaying(track As Track)
        Try
            Post("track.updateNowPlaying", TrackParameters(track))
        Catch ex As WebException
        End Try
    End Sub

    ''' <summary>
    ''' Lets a WebException through when the service can't be reached; the caller caches the track.
    ''' </summary>
    Public Sub Scrobble(track As Track)
        Dim parameters = TrackParameters(track)
        parameters("timestamp") = New DateTimeOffset(track.WhenStartedPlaying.Value).ToUnixTimeSeconds().ToString()
        Post("track.scrobble", parameters)
    End Sub

    Private Shared Function TrackParameters(track As Track) As NameValueCollection
        Return New NameValueCollection From {
            {"artist", track.ArtistName}, {"track", track.TrackName}, {"album", track.AlbumName},
            {"duration", CInt(track.Duration.TotalSeconds).ToString()}, {"trackNumber", track.TrackNumber.ToString()}}
    End Function

    Private Function Post(method As String, parameters As NameValueCollection) As XmlDocument
        parameters("method") = method
        parameters("api_key") = apiKey
        If Not String.IsNullOrEmpty(sessionKey) Then parameters("sk") = sessionKey
        parameters("api_sig") = Signature(parameters)

        Dim reply As String
        Try
            Using client As New WebClient()
                reply = Encoding.UTF8.GetString(client.UploadValues(If(Environment.GetEnvironmentVariable("LASTFM_API_URL"), "https://ws.audioscrobbler.com/2.0/"), parameters))
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing AndAlso ex.Response.ContentType.Contains("xml")
            ' A failed call comes with an HTTP error status and the service's <lfm> reply.
            Using reader As New StreamReader(ex.Response.GetResponseStream())
                reply = reader.ReadToEnd()
            End Using
        End Try

        Dim document As New XmlDocument()
        document.LoadXml(reply)
        Dim lfmError = document.SelectSingleNode("/lfm[@status='failed']/error")
        If lfmError IsNot Nothing Then
            Throw New Api.LastFmApiException(lfmError.InnerText.Trim() & " Error code = " & lfmError.Attributes("code").Value)
        End If
        Return document
    End Function

    ''' <summary>
    ''' The API's signature: MD5 of the parameters sorted by name, each name followed by its value,
    ''' then the secret.
    ''' </summary>
    Private Function Signature(parameters As NameValueCollection) As String
        Dim text As New StringBuilder()
        For Each name In parameters.AllKeys.OrderBy(Function(n) n, StringComparer.Ordinal)
            text.Append(name).Append(parameters(name))
        Next
        text.Append(apiSecret)
        Using md5 = System.Security.Cryptography.MD5.Create()
            Return String.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(text.ToString())).Select(Function(b) b.ToString("x2")))
        End Using
    End Function
End Class
