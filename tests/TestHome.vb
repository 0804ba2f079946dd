''' <summary>
''' One temporary home for the whole test run, set before the program's Shared paths are read:
''' HOME and the data and config folders, and the Windows Run key that Mono's registry lacks.
''' </summary>
Friend Module TestHome
    Friend Const RunKeyFolder As String = ".mono/registry/CurrentUser/software/microsoft/windows/currentversion/run"
    Friend ReadOnly Folder As String = Prepare()

    Private Function Prepare() As String
        Dim home = Path.Combine(Path.GetTempPath(), "JustScrobbleTests-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("HOME", home)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(home, "data"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(home, "config"))
        Directory.CreateDirectory(Path.Combine(home, "data", "JustScrobble"))
        Directory.CreateDirectory(Path.Combine(home, RunKeyFolder))
        Return home
    End Function
End Module
