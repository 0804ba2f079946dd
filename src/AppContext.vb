' Runs the program as a tray application with no main window. The constructor loads the track
' cache, prepares scrobbling, opens a TCP listener on the loopback address and shows the tray
' icon, in that order. A timer then polls the listener: on each tick a waiting connection is read
' as UTF-8 until the client closes it, and the text goes to Scrobbling.StartScrobblingProcedure.
' The tray menu turns start-with-Windows on or off through a value under the current user's Run
' registry key, opens the About form, or stops the listener and exits.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Win32

Public Class AppContext
    Inherits ApplicationContext
    ''' <summary>
    ''' With an upper bound of 1024 the buffer holds 1025 bytes, and it is reused for every read of
    ''' every connection.
    ''' </summary>
    Dim bytes(1024) As [Byte]
    ''' <summary>
    ''' Gathers the text of the current connection and is reset before each new one.
    ''' </summary>
    Dim data As String = Nothing
    Private server As TcpListener
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread, so each Accept call runs there and blocks the
    ''' tray while it reads.
    ''' </summary>
    Private WithEvents TmrAccept As New Timer
    ''' <summary>
    ''' Shared so that the shared icon-switching methods can reach it without an instance.
    ''' </summary>
    Private Shared WithEvents TrayIcon As New NotifyIcon
    Private CmsTrayIcon As ContextMenuStrip

    ' This is the mnu that is running in the tray
    Private Shared WithEvents MnuAutorun As New ToolStripMenuItem("Start with Windows")
    Private WithEvents MnuAbout As New ToolStripMenuItem("About")
    Private WithEvents MnuSep1 As New ToolStripSeparator()
    Private WithEvents MnuExit As New ToolStripMenuItem("Exit")

    Sub New()
        CmsTrayIcon = New ContextMenuStrip()
        CmsTrayIcon.Items.AddRange(New ToolStripItem() {MnuAutorun, MnuAbout, MnuSep1, MnuExit})

        ' Stored tracks are loaded before the listener starts, so they are in memory before any
        ' new message arrives.
        Cache.ReadCache()
        Scrobbling.PrepareScrobbling()
        Listen()
        ToTray()
    End Sub

    Private Sub Listen()
        Try
            server = Nothing
            Dim port = 13001
            Dim localAddr As IPAddress = IPAddress.Parse("127.0.0.1")

            server = New TcpListener(localAddr, port)

            ' wait for the winamp plugin to connect
            server.Start()

            ' Polling is enabled only after Start succeeds; if Start throws, the timer stays off
            ' and nothing is ever accepted.
            TmrAccept.Enabled = True
        Catch e As SocketException
            MessageBox.Show("Can't receive messages from the Winamp-Plugin.")
        End Try
    End Sub

    Private Sub StopServer()
        Try
            server.Stop()
        Catch e As SocketException
        End Try
    End Sub

    Private Sub Accept()
        Dim client As TcpClient = Nothing
        Try
            ' Checking Pending first keeps AcceptTcpClient from blocking the UI thread when nobody
            ' is connecting.
            If server.Pending Then
                client = server.AcceptTcpClient()

                data = Nothing

                ' Get a stream object for reading and writing
                Dim stream As NetworkStream = client.GetStream()

                Dim i As Integer

                ' Loop to receive all the data sent by the client.
                i = stream.Read(bytes, 0, bytes.Length)
                ' Read returns 0 only after the client closes its side, so one message ends
                ' exactly when the plugin disconnects.
                While (i <> 0)
                    data &= Encoding.UTF8.GetString(bytes, 0, i)

                    i = stream.Read(bytes, 0, bytes.Length)
                End While

                client.Close()

                ' If the client sent no bytes, data is still Nothing here.
                Scrobbling.StartScrobblingProcedure(data)
            End If
        Catch e As SocketException
        Catch e As IO.IOException
            ' A connection reset by the plugin fails the read; it is closed and the tick goes on.
            client.Close()
        End Try
    End Sub

    Private Sub TmrAccept_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TmrAccept.Tick
        Accept()
    End Sub

    Private Sub ToTray()
        TrayIcon.ContextMenuStrip = CmsTrayIcon
        TrayIcon.Text = "JustScrobble"
        TrayIcon.Icon = My.Resources.icon_greyscale
        TrayIcon.Visible = True
    End Sub

    Private Sub MnuExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MnuExit.Click
        StopServer()
        TrayIcon.Visible = False
        Application.Exit()
    End Sub

    Private Sub MnuAbout_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MnuAbout.Click
        FrmAbout.Show()
    End Sub

    Private Shared Sub MnuAutorun_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MnuAutorun.Click
        ' Inverts whatever the registry currently says rather than relying on the menu's check
        ' state.
        Autostart(Not DoesKeyExist())
    End Sub

    Public Shared Sub SwitchToGreyScaleIcon()
        TrayIcon.Icon = My.Resources.icon_greyscale
    End Sub

    Public Shared Sub SwitchToColorIcon()
        TrayIcon.Icon = My.Resources.icon
    End Sub

    Private Shared Sub TrayIcon_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TrayIcon.Click
        ' Refreshes the check mark from the registry each time the icon is clicked, so it matches
        ' changes made outside the program.
        MnuAutorun.Checked = DoesKeyExist()
    End Sub

    Private Shared Function DoesKeyExist() As Boolean
        ' Opened read-only; only the presence of the value is checked, not whether it holds this
        ' executable's path.
        Dim regkey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
        Dim regkeyValue = regkey.GetValue("JustScrobble")
        regkey.Close()

        Return regkeyValue IsNot Nothing
    End Function

    ''' <summary>
    ''' Autostart Function, enable or disable is given through bool value.
    ''' </summary>
    ''' <param name="autostartEnable">Enable or disable the autostart.</param>
    Public Shared Sub Autostart(ByVal autostartEnable As Boolean)
        ' Opened writable; DeleteValue with False does not throw when the value is already absent.
        Dim regkey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)

        If autostartEnable Then
            ' Enable 
            regkey.SetValue("JustScrobble", Application.ExecutablePath)
        Else
            ' Remove
            regkey.DeleteValue("JustScrobble", False)
        End If

        regkey.Close()
    End Sub
End Class
