''' <summary>
''' Runs the built program end to end in a scratch folder and checks the config files it leaves
''' behind. Each test seeds the live, backup or temp file, calls Run, and then compares the files
''' line by line. The folder and the three paths are per-instance fields, so no test sees another's
''' files.
''' </summary>
Public Class Form1Tests

    ' xunit makes a new instance for each test, so each runs in a working folder of its own, where
    ' the program's Windows paths are plain file names.
    Private ReadOnly folder As String = Directory.CreateTempSubdirectory().FullName
    ''' <summary>
    ''' On Mono the backslashes are not separators and "C:" is not a root, so each of these three
    ''' paths is one file directly inside folder.
    ''' </summary>
    Private ReadOnly liveFile As String = Path.Combine(folder, "C:\fp\datadir\WSTN\focalpoint.config.xml")
    Private ReadOnly backupFile As String = Path.Combine(folder, "C:\fp\datadir\WSTN\focalpoint.config_bak.xml")
    Private ReadOnly tempFile As String = Path.Combine(folder, "C:\fp\datadir\WSTN\focalpoint.config.xml_temp")
    ''' <summary>
    ''' Every replaced line must equal this exactly, including the leading tab and the empty
    ''' startup_script value.
    ''' </summary>
    Private Const FixedLine As String = vbTab & "<KeyValuePairs default_commandmap=""default.commandmap.xml"" standard_commandmap=""standard.commandmap.xml"" mapped_commandmap=""mapped.commandmap.xml"" default_fontsize=""8"" default_fontweight=""4"" default_fontname=""ANSI-8x12"" type_ahead=""true"" startup_script_type=""browser"" startup_script=""""/>"

    ' Starts the built Startup.exe under Mono, as a workstation starts it; it must exit without
    ' waiting on its window.
    Private Function Run() As Integer
        Dim start As New ProcessStartInfo("mono")
        ' Four levels up from the test output reaches the repository, so the Debug net48 build of
        ' src must exist before these tests run.
        start.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src", "bin", "Debug", "net48", "Startup.exe"))
        start.WorkingDirectory = folder
        Using program As Process = Process.Start(start)
            ' A false return means the program was still running after 60 seconds, and the test
            ' fails here.
            Assert.True(program.WaitForExit(60000))
            Return program.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub ReplacesEveryKeyValuePairsLineAndKeepsTheOldFileAsBackup()
        Dim old As String() = {"<configuration>", "  <KeyValuePairs type_ahead=""false""/>", "  <Printer/>", "<KeyValuePairs/>", "</configuration>"}
        File.WriteAllLines(liveFile, old)
        Assert.Equal(0, Run())
        ' Both lines are swapped whole, whatever their indent or attributes, while the other lines
        ' pass through unchanged.
        Assert.Equal({"<configuration>", FixedLine, "  <Printer/>", FixedLine, "</configuration>"}, File.ReadAllLines(liveFile))
        Assert.Equal(old, File.ReadAllLines(backupFile))
        Assert.False(File.Exists(tempFile))
    End Sub

    <Fact>
    Public Sub DropsAnOldBackupAndALeftoverTempFileFirst()
        File.WriteAllLines(liveFile, {"<Printer/>"})
        File.WriteAllLines(backupFile, {"<OldBackup/>"})
        File.WriteAllLines(tempFile, {"<LeftoverTemp/>"})
        Assert.Equal(0, Run())
        Assert.Equal({"<Printer/>"}, File.ReadAllLines(liveFile))
        ' Both files end up holding the live content. Neither the old backup nor the leftover temp
        ' text survives.
        Assert.Equal({"<Printer/>"}, File.ReadAllLines(backupFile))
    End Sub

    <Fact>
    Public Sub WritesNothingWithoutALiveConfig()
        Assert.Equal(0, Run())
        ' No backup or temp file is created when there is no live config.
        Assert.Empty(Directory.GetFiles(folder))
    End Sub

End Class
