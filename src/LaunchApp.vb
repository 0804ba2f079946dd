Imports System.IO

''' <summary>
''' Application's entry point
''' </summary>

Public Module LaunchApp

    ''' <summary>
    ''' Application's entry point
    ''' </summary>
    Public Sub Main()

        ' Runs before any form exists, so a missing scrobbler library ends the process with exit
        ' code 1 before the tray icon appears.
        StartUpChecks()

        'Initialize things like WinForms
        Application.EnableVisualStyles()

        'This class will create our task tray icon, etc...
        Application.Run(New AppContext())

    End Sub

    Private Sub StartUpChecks()

        If Not System.IO.File.Exists(System.IO.Path.Combine(Application.StartupPath, "Lpfm.LastFmScrobbler.dll")) Then
            MessageBox.Show("Lpfm.LastFmScrobbler.dll is missing", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Environment.Exit(1)
        End If

    End Sub


End Module
