' Runs the built AutoUpdate.exe under Mono with MONO_IOMAP=all, as the application that it updates
' starts it, in a temporary install that is also its working folder. Needs an X display (xvfb-run)
' and xdotool, which answers the program's message boxes.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random folder under the temp path, and Dispose deletes it
    ''' whole; it is the install and working folder into which the built AutoUpdate.exe and its
    ''' files are copied.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly AppFolder As String = Path.Combine(Root, "app")
    Private ReadOnly DownloadFolder As String = Path.Combine(Root, "download")
    Private ReadOnly Uploads As String = Path.Combine(Root, "uploads")
    Private Drive As Process
    Private StoppedServices As String = ""

    Public Sub New()
        Directory.CreateDirectory(AppFolder)
        Directory.CreateDirectory(DownloadFolder)
        Directory.CreateDirectory(Uploads)
        ' Copies every file of the built src project into Root, so Run can start AutoUpdate.exe
        ' from there.
        For Each f In Directory.GetFiles(Built("src"))
            File.Copy(f, Path.Combine(Root, Path.GetFileName(f)))
        Next
        ' The update archive is named after the version that the update-only tests ask for, "2.0",
        ' and holds a Lib.dll whose text is "new".
        Using update = ZipFile.Open(Path.Combine(DownloadFolder, "2.0.zip"), ZipArchiveMode.Create)
            Using writer As New StreamWriter(update.CreateEntry("Lib.dll").Open())
                writer.Write("new")
            End Using
        End Using
        File.WriteAllText(Path.Combine(AppFolder, "Lib.dll"), "old")
        File.WriteAllText(Path.Combine(AppFolder, "Old.dll"), "old")
        ' The script writes a "started" file beside itself, which is how AssertStarted sees that
        ' the application was launched.
        File.WriteAllText(Path.Combine(AppFolder, "app.sh"), "#!/bin/sh" & vbLf & "touch ""$(dirname ""$0"")/started""" & vbLf)
        ' The script must be executable to be started; the call waits for chmod so that this holds
        ' before any test runs.
        Process.Start("chmod", "+x """ & Path.Combine(AppFolder, "app.sh") & """").WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Drive IsNot Nothing Then Drive.Kill()
        Directory.Delete(Root, True)
    End Sub

    Private Shared Function Built(project As String) As String
        ' Maps this test's output folder to another project's by swapping the path segment: for
        ' example, .../tests/bin/Debug/ becomes .../src/bin/Debug/.
        Return AppDomain.CurrentDomain.BaseDirectory.Replace("/tests/", "/" & project & "/")
    End Function

    ' Writes UpdateInfo.txt, runs the program to its end, pressing Return in each message box,
    ' and gives what it printed.
    Private Function Run(ParamArray lines As String()) As String
        ' The tests pass two shapes of lines: version, download folder, app folder and app for an
        ' update; or database folder and id, optionally followed by update lines or an app name.
        File.WriteAllLines(Path.Combine(Root, "UpdateInfo.txt"), lines)
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(Root, "AutoUpdate.exe") & """")
        start.WorkingDirectory = Root
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("AUTOUPDATE_DRIVE_URL") = "http://127.0.0.1:8765/"
        start.EnvironmentVariables("STANDIN_STOPPED_SERVICES") = StoppedServices
        Using program = Process.Start(start)
            ' Reading starts before the wait loop, so the program cannot block on a full output
            ' pipe while the loop waits for it.
            Dim output = program.StandardOutput.ReadToEndAsync()
            ' Each second that the program is still running, xdotool presses Return in the focused
            ' window, closing any message box. After 90 tries without an exit, the assert fails.
            For wait = 1 To 90
                If program.WaitForExit(1000) Then Exit For
                Process.Start("xdotool", "key Return").WaitForExit()
            Next
            Assert.True(program.HasExited, "AutoUpdate did not end")
            Return output.Result
        End Using
    End Function

    ' Starts the Drive stand-in, with its key file beside the program, and writes the database
    ' pairs, the first one named last. Under Mono, UploadDatabases finds "C:\RhinoDB\X.mdf" as a file
    ' of that whole name in the working folder, and reads its time at C:/RhinoDB/X.mdf: both are written.
    Private Sub StartDrive(ParamArray databases As String())
        Dim standIn = Built("stubs/DriveStandIn")
        File.Copy(Path.Combine(standIn, "../../../GoogleDriveKey.json"), Path.Combine(Root, "GoogleDriveKey.json"))
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(standIn, "DriveStandIn.exe") & """ """ & Uploads & """")
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        Drive = Process.Start(start)
        Drive.StandardOutput.ReadLine()
        ' Here "C:" is only an ordinary folder name inside Root.
        Directory.CreateDirectory(Path.Combine(Root, "C:", "RhinoDB"))
        For i = 0 To databases.Length - 1
            For Each folder In {"C:\RhinoDB\", "C:/RhinoDB/"}
                Dim database = Path.Combine(Root, folder & databases(i))
                File.WriteAllText(database & ".mdf", databases(i))
                File.WriteAllText(database & "_log.ldf", databases(i) & " log")
                ' Database i gets a write time i hours back, so the first name given is the
                ' newest. With "RhinoFab" and "Rhino1100", RhinoFab is dated now and Rhino1100 an
                ' hour back.
                File.SetLastWriteTime(database & ".mdf", Date.Now.AddHours(-i))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Maps each entry's name to its text; two entries with the same name would make ToDictionary
    ''' throw.
    ''' </summary>
    Private Shared Function Entries(zip As String) As Dictionary(Of String, String)
        Using archive = ZipFile.OpenRead(zip)
            Return archive.Entries.ToDictionary(Function(e) e.Name, Function(e) New StreamReader(e.Open()).ReadToEnd())
        End Using
    End Function

    Private Sub AssertUpdated()
        Assert.Equal("new", File.ReadAllText(Path.Combine(AppFolder, "Lib.dll")))
        Assert.False(File.Exists(Path.Combine(AppFolder, "Old.dll")))
        ' Single fails unless exactly one backup archive was made.
        Dim backup = Entries(Directory.GetFiles(Path.Combine(AppFolder, "Backups"), "Backup *.zip").Single())
        ' The backup holds the app folder as it was before the update, including app.sh; sorting
        ' ordinally fixes the order for comparison.
        Assert.Equal({"Lib.dll", "Old.dll", "app.sh"}, backup.Keys.OrderBy(Function(k) k, StringComparer.Ordinal))
        Assert.Equal("old", backup("Lib.dll"))
        AssertStarted()
    End Sub

    Private Sub AssertStarted(Optional folder As String = Nothing)
        ' The application starts separately from AutoUpdate, so the marker is polled for up to 50
        ' × 100 ms, which is five seconds.
        For tries = 1 To 50
            If File.Exists(Path.Combine(If(folder, AppFolder), "started")) Then Return
            Threading.Thread.Sleep(100)
        Next
        Assert.Fail("the application was not started")
    End Sub

    <Fact>
    Public Sub UpdateJobReplacesTheApplicationAfterBackingItUp()
        Run("2.0", DownloadFolder, AppFolder, "app.sh")
        AssertUpdated()
    End Sub

    <Fact>
    Public Sub FailedDownloadLeavesTheApplicationAsItWas()
        ' The download folder has no 9.9 archive, so the update fails, yet the application must
        ' still start.
        Run("9.9", DownloadFolder, AppFolder, "app.sh")
        Assert.Equal("old", File.ReadAllText(Path.Combine(AppFolder, "Lib.dll")))
        Assert.True(File.Exists(Path.Combine(AppFolder, "Old.dll")))
        Assert.False(Directory.Exists(Path.Combine(AppFolder, "Backups")))
        AssertStarted()
    End Sub

    <Fact>
    Public Sub UpdateAndBackupJobUploadsTheNewerDatabasePair()
        StartDrive("RhinoFab", "Rhino1100")
        Dim output = Run("C:\RhinoDB", "UMID42", "2.0", DownloadFolder, AppFolder, "app.sh")
        AssertUpdated()
        Dim upload = Directory.GetFiles(Uploads).Single()
        Assert.StartsWith("UMID42 RhinoDB ", Path.GetFileName(upload))
        ' Only the newer pair, RhinoFab, is uploaded; Rhino1100 is left out.
        Assert.Equal(New Dictionary(Of String, String) From {{"RhinoFab.mdf", "RhinoFab"}, {"RhinoFab_log.ldf", "RhinoFab log"}}, Entries(upload))
        Assert.Single(Directory.GetFiles(Path.Combine(AppFolder, "Backups"), "RhinoDB *.zip"))
        For Each line In {"MSSQL$SQLEXPRESS stopped", "SQLWriter stopped", "MSSQL$SQLEXPRESS started", "SQLWriter started"}
            Assert.Contains("Service " & line, output)
        Next
    End Sub

    <Fact>
    Public Sub BackupJobUploadsTheOnlyDatabasePair()
        StartDrive("Rhino1100")
        Directory.CreateDirectory(Path.Combine(Root, "C:", "RhinoDB Backups"))
        ' SQLWriter is stopped already, and the batch file takes two seconds.
        StoppedServices = "SQLWriter"
        File.WriteAllText(Path.Combine(Root, "TakeOwnershipOfRhinoDB.bat"), "#!/bin/sh" & vbLf & "sleep 2" & vbLf & "echo Permissions granted" & vbLf)
        Dim output = Run("C:\RhinoDB", "UMID7")
        Dim upload = Directory.GetFiles(Uploads).Single()
        Assert.StartsWith("UMID7 RhinoDB ", Path.GetFileName(upload))
        Assert.Equal({"Rhino1100.mdf", "Rhino1100_log.ldf"}, Entries(upload).Keys)
        Assert.Single(Directory.GetFiles(Path.Combine(Root, "C:", "RhinoDB Backups"), "RhinoDB *.zip"))
        Assert.Contains("Service SQLWriter started", output)
        ' The index must be at least 0 and no later than the stop line, so the batch file's output
        ' has to appear before the SQL Server service is stopped.
        Assert.InRange(output.IndexOf("Permissions granted"), 0, output.IndexOf("Service MSSQL$SQLEXPRESS stopped"))
        ' Without its log file the backup stops with a message, and the services still start again.
        For Each folder In {"C:\RhinoDB\", "C:/RhinoDB/"}
            File.Delete(Path.Combine(Root, folder & "Rhino1100_log.ldf"))
        Next
        output = Run("C:\RhinoDB", "UMID7")
        ' Still a single file in Uploads, so the failed second run uploaded nothing.
        Assert.Single(Directory.GetFiles(Uploads))
        Assert.Contains("Service MSSQL$SQLEXPRESS started", output)
    End Sub

    <Fact>
    Public Sub BackupJobWithANameStartsTheApplicationFromTheWorkingFolder()
        StartDrive("RhinoFab")
        Directory.CreateDirectory(Path.Combine(Root, "C:", "RhinoDB Backups"))
        ' Only a name is given here, without an app folder, so the script is placed in the working
        ' folder, and the marker is checked there.
        File.Copy(Path.Combine(AppFolder, "app.sh"), Path.Combine(Root, "app.sh"))
        Run("C:\RhinoDB", "UMID3", "app.sh")
        Assert.StartsWith("UMID3 RhinoDB ", Path.GetFileName(Directory.GetFiles(Uploads).Single()))
        AssertStarted(Root)
    End Sub
End Class
