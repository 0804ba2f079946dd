' Stand-in for the LPFM Last.fm Scrobbler library's track, with the members JustScrobble uses.
Public Class Track
    Public Property TrackName As String
    Public Property ArtistName As String
    Public Property AlbumName As String
    Public Property Duration As TimeSpan
    Public Property TrackNumber As Integer
    Public Property WhenStartedPlaying As DateTime?
End Class

Public Class UserCredentials
    Public Property Username As String
    Public Property Password As String
End Class

Namespace Api
    ''' <summary>
    ''' A failed reply of the Last.fm web service: its error text followed by "Error code = N".
    ''' </summary>
    Public Class LastFmApiException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
