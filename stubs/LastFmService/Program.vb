' Stand-in for the Last.fm web service (API 2.0): auth.getMobileSession, track.updateNowPlaying
' and track.scrobble, answered with <lfm> replies.
' Usage: LastFmService.exe <url prefix, e.g. http://127.0.0.1:18080/2.0/> <data folder> <user:password>...
' Session keys are kept in <data folder>/sessions, scrobbles appended to <data folder>/scrobbles.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Text

''' <summary>
''' Answers form-encoded POSTs for a session key and for now-playing and scrobble calls, checking
''' accounts from the arguments and session keys held in memory and in a file reloaded at start, and
''' printing each track call as a line the tests read.
''' </summary>
Module Program
    Private ReadOnly accounts As New Dictionary(Of String, String)
    ' Session key -> user name.
    Private ReadOnly sessions As New Dictionary(Of String, String)
    Private dataFolder As String
    Private sessionsFile As String
    Private Const MissingParameter As String = "Invalid parameters - Your request is missing a required parameter"

    Sub Main(args As String())
        dataFolder = args(1)
        Directory.CreateDirectory(dataFolder)
        sessionsFile = Path.Combine(dataFolder, "sessions")
        For Each account In args.Skip(2)
            Dim parts = account.Split({":"c}, 2)
            accounts(parts(0)) = parts(1)
        Next
        If File.Exists(sessionsFile) Then
            For Each line In File.ReadAllLines(sessionsFile)
                Dim parts = line.Split(" "c)
                sessions(parts(0)) = parts(1)
            Next
        End If

        Dim listener As New HttpListener()
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("Last.fm stand-in listening on " & args(0))
        Do
            Dim context = listener.GetContext()
            Dim reply As String
            Using reader As New StreamReader(context.Request.InputStream)
                reply = Answer(ParseForm(reader.ReadToEnd()))
            End Using
            Dim body = Encoding.UTF8.GetBytes(reply)
            context.Response.StatusCode = If(reply.Contains("status=""failed"""), 400, 200)
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function ParseForm(body As String) As NameValueCollection
        Dim form As New NameValueCollection()
        For Each pair In body.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts = pair.Split({"="c}, 2)
            form(WebUtility.UrlDecode(parts(0))) = WebUtility.UrlDecode(If(parts.Length > 1, parts(1), ""))
        Next
        Return form
    End Function

    ''' <summary>
    ''' This stub never checks api_key or api_sig, while Last.fm refuses a call whose signature is
    ''' wrong with error 13.
    ''' </summary>
    Private Function Answer(form As NameValueCollection) As String
        Dim user As String = Nothing
        Select Case form("method")
            Case "auth.getMobileSession"
                If String.IsNullOrEmpty(form("username")) OrElse String.IsNullOrEmpty(form("password")) Then
                    Return Failed(6, MissingParameter)
                End If
                Dim password As String = Nothing
                If Not accounts.TryGetValue(form("username"), password) OrElse password <> form("password") Then
                    Return Failed(4, "Authentication Failed - Invalid username or password")
                End If
                Dim key = Guid.NewGuid().ToString("N")
                sessions(key) = form("username")
                File.AppendAllText(sessionsFile, key & " " & form("username") & Environment.NewLine)
                Return "<lfm status=""ok""><session><name>" & SecurityElement.Escape(form("username")) & "</name><key>" & key & "</key><subscriber>0</subscriber></session></lfm>"
            Case "track.updateNowPlaying", "track.scrobble"
                If form("sk") Is Nothing OrElse Not sessions.TryGetValue(form("sk"), user) Then
                    Return Failed(9, "Invalid session key - Please re-authenticate")
                End If
                If String.IsNullOrEmpty(form("artist")) OrElse String.IsNullOrEmpty(form("track")) Then
                    Return Failed(6, MissingParameter)
                End If
                Dim line = String.Join(" | ", form("method"), user, form("artist"), form("track"), form("album"), form("duration"), form("timestamp"))
                Console.WriteLine(line)
                If form("method") = "track.scrobble" Then
                    File.AppendAllText(Path.Combine(dataFolder, "scrobbles"), line & Environment.NewLine)
                End If
                Return "<lfm status=""ok""></lfm>"
            Case Else
                Return Failed(3, "Invalid Method - No method with that name in this package")
        End Select
    End Function

    Private Function Failed(code As Integer, message As String) As String
        Return "<lfm status=""failed""><error code=""" & code & """>" & message & "</error></lfm>"
    End Function
End Module
