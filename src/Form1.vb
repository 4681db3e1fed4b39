' Runs once at startup as an updater and database backup tool, then starts the target program and
' ends the process. Form1_Load reads UpdateInfo.txt beside the executable and picks the work by
' how many leading non-blank lines it holds. Four or six lines download a versioned zip, back up
' the application folder, delete its DLLs and extract the update. Two, three or six lines stop the
' SQL services, zip the newer database pair, upload it to Google Drive and restart the services.
' Fields filled from those lines are read by the later methods, frmProgress1 must exist before
' UploadDatabases writes its labels, and Timer1 shows download progress through dlProgress.
Imports System.Threading
Imports C1.C1Zip
Imports Google.Apis.Drive.v3
Public Class Form1
    Public frmProgress1 As frmProgress
    Public ApplicationFolder As String
    ''' <summary>
    ''' dlProgress holds the last download percentage as text; the WebClient handlers in
    ''' DownloadFile write it and Timer1_Tick reads it.
    ''' </summary>
    Public tempDLLocation, ApplicationName, dlProgress As String
    Public OverallProgress As Double
    ''' <summary>
    ''' Temporary path of the downloaded update, set by DownloadFile and opened again by ExtractZip.
    ''' </summary>
    Private DownloadedZip As String
    Private DriveService1 As DriveService

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        Cursor = Cursors.WaitCursor

        Cursor = Cursors.Default
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim Version As String
        Dim UpdateInfoLines As New ArrayList
        Dim CallUpload As Boolean
        Dim strData As String
        ' Reading stops at end of file, where NullCheckStr turns Nothing into "", or at the first
        ' blank line, so anything after a blank line is ignored.
        Using strReader As New System.IO.StreamReader(GetAppPath() & "\UpdateInfo.txt")
            strData = NullCheckStr(strReader.ReadLine)
            Do Until strData = ""
                UpdateInfoLines.Add(strData)
                strData = NullCheckStr(strReader.ReadLine)
            Loop
        End Using
        CallUpload = False
        ' With six lines, the first two are the database location and UMID, and the last four have
        ' the same meaning as in the four-line case: version, download location, application
        ' folder and program name.
        If UpdateInfoLines.Count = 4 Or UpdateInfoLines.Count = 6 Then
            If UpdateInfoLines.Count = 6 Then
                Version = UpdateInfoLines(2)
                tempDLLocation = UpdateInfoLines(3)
                ApplicationFolder = UpdateInfoLines(4)
                ApplicationName = UpdateInfoLines(5)
                CallUpload = True
            ElseIf UpdateInfoLines.Count = 4 Then
                Version = UpdateInfoLines(0)
                tempDLLocation = UpdateInfoLines(1)
                ApplicationFolder = UpdateInfoLines(2)
                ApplicationName = UpdateInfoLines(3)
                CallUpload = False
            End If
            frmProgress1 = New frmProgress
            frmProgress1.UseTimer = False
            frmProgress1.ProgressBar1.Style = ProgressBarStyle.Continuous
            frmProgress1.ProgressBar1.Maximum = 100
            frmProgress1.lblMessageLabel.Text = "Downloading Update...."
            frmProgress1.StartPosition = FormStartPosition.CenterScreen
            frmProgress1.ShowInTaskbar = False
            frmProgress1.Show()
            frmProgress1.BringToFront()
            frmProgress1.Refresh()
            My.Application.DoEvents()
            Cursor = Cursors.WaitCursor
            ' Backup, DLL removal and extraction run only after a successful download; each step
            ' reports its own errors, and the next step still runs.
            If DownloadFile(Version) Then
                frmProgress1.lblMessageLabel.Text = "Creating Backup..."
                My.Application.DoEvents()
                ZipFiles(ApplicationFolder)
                frmProgress1.lblMessageLabel.Text = "Extracting Update..."
                My.Application.DoEvents()
                KillDLLs()
                ExtractZip(ApplicationFolder)
            End If


        ElseIf UpdateInfoLines.Count = 2 Or UpdateInfoLines.Count = 3 Then
            ' Two or three lines mean a backup only, and a third line names the program to start
            ' afterwards.
            If frmProgress1 Is Nothing Then
                frmProgress1 = New frmProgress
                frmProgress1.UseTimer = False
                frmProgress1.ProgressBar1.Style = ProgressBarStyle.Continuous
                frmProgress1.ProgressBar1.Maximum = 100
                frmProgress1.lblMessageLabel.Text = "Backing Up Databases...."
                frmProgress1.StartPosition = FormStartPosition.CenterScreen
                frmProgress1.ShowInTaskbar = False
                frmProgress1.Show()
                frmProgress1.BringToFront()
                frmProgress1.Refresh()
                My.Application.DoEvents()
            End If
            If UpdateInfoLines.Count = 3 Then
                ApplicationName = UpdateInfoLines(2)
            End If
            CallUpload = True
        End If
        If CallUpload Then
            ' In every backup mode the first two lines are passed on, because six-line files keep
            ' them at the top.
            UploadDatabases(UpdateInfoLines(0), UpdateInfoLines(1))
        End If
        Cursor = Cursors.Default
        ' With no program name and no folder, as when the file was empty and both fields are still
        ' Nothing, only a message is shown; after this block End closes the process.
        If ApplicationName = "" Then
            If ApplicationFolder = "" Then
                MsgBox("Update/Backup Complete. You may now start the software.")
            Else
                Process.Start(ApplicationFolder & "\RhinoFab.exe")
            End If
        Else
            ' An empty folder starts ApplicationName exactly as given; otherwise the name is
            ' joined to the folder with a backslash.
            Process.Start(If(ApplicationFolder = "", ApplicationName, ApplicationFolder & "\" & ApplicationName))
        End If
        End
    End Sub

    ''' <summary>
    ''' Stops the SQL services so their database files can be read, zips the newer pair, uploads the
    ''' zip and starts the services again. Errors jump to UpdateErrHandler, which may retry a
    ''' statement, skip it, or show the message and restart the services.
    ''' </summary>
    Private Sub UploadDatabases(DBLocation As String, UMID As String)
        On Error GoTo UpdateErrHandler
        Dim DBBackupLocation As String
        Dim szZipFilePath As String
        Dim z As C1.C1Zip.C1ZipFile
        ' Without the batch file the method returns before any service is touched.
        If Not My.Computer.FileSystem.FileExists(GetAppPath() & "\TakeOwnershipOfRhinoDB.bat") Then
            MsgBox("COULD NOT LOCATE PERMISSIONS BATCH FILE, DATABASE BACKUP WILL BE CANCELLED")
            Exit Sub
        End If
        Dim startInfo As New System.Diagnostics.ProcessStartInfo()
        startInfo.FileName = GetAppPath() & "\TakeOwnershipOfRhinoDB.bat"
        startInfo.UseShellExecute = True
        startInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal
        Dim proc As Process = Process.Start(startInfo)
        ' The services are stopped only once the batch file has granted access and ended.
        proc.WaitForExit()

        ' Sign-in comes before the services are stopped, so a failed sign-in reaches the handler
        ' with the services still running.
        Call InitializeGoogleApi()
        Dim s1 As New System.ServiceProcess.ServiceController("MSSQL$SQLEXPRESS")
        Dim s2 As New System.ServiceProcess.ServiceController("SQLWriter")
        ' ServiceController.Stop throws on a service that is already stopped, so services that are
        ' stopped or stopping are left alone.
        If Not s1.Status.Equals(ServiceProcess.ServiceControllerStatus.Stopped) And Not s1.Status.Equals(ServiceProcess.ServiceControllerStatus.StopPending) Then
            s1.Stop()
        End If
        If Not s2.Status.Equals(ServiceProcess.ServiceControllerStatus.Stopped) And Not s2.Status.Equals(ServiceProcess.ServiceControllerStatus.StopPending) Then
            s2.Stop()
        End If

        ' The backup folder is ApplicationFolder\Backups\ when a folder is known; otherwise it is
        ' a Backups folder under a fixed install path when that path exists, and a folder at the
        ' root of C: when it does not.
        If ApplicationFolder IsNot Nothing AndAlso ApplicationFolder <> "" Then
            If Not My.Computer.FileSystem.DirectoryExists(ApplicationFolder & "\Backups\") Then
                My.Computer.FileSystem.CreateDirectory(ApplicationFolder & "\Backups\")
            End If
            DBBackupLocation = ApplicationFolder & "\Backups\"
        Else
            If My.Computer.FileSystem.DirectoryExists("C:\Program Files\SoltaLin Group\RhinoFab") Then
                If Not My.Computer.FileSystem.DirectoryExists("C:\Program Files\SoltaLin Group\RhinoFab\Backups\") Then
                    My.Computer.FileSystem.CreateDirectory("C:\Program Files\SoltaLin Group\RhinoFab\Backups\")
                End If
                DBBackupLocation = "C:\Program Files\SoltaLin Group\RhinoFab\Backups\"
            Else
                If Not My.Computer.FileSystem.DirectoryExists("C:\RhinoDB Backups\") Then
                    My.Computer.FileSystem.CreateDirectory("C:\RhinoDB Backups\")
                End If
                DBBackupLocation = "C:\RhinoDB Backups\"
            End If
        End If

        frmProgress1.lblMessageLabel.Text = "Compressing Databases...."
        ' The name comes from the culture-dependent text of Now, with "/" changed to "-" and ":"
        ' to a colon-like letter, because Windows file names cannot contain either character.
        szZipFilePath = DBBackupLocation & "RhinoDB " & Now.ToString.Replace("/", "-").Replace(":", "꞉") & ".zip"
        z = New C1.C1Zip.C1ZipFile
        z.Create(szZipFilePath)
        ' When both databases exist, only the one whose .mdf was written last is zipped, together
        ' with its log file. When neither exists, the zip is created and uploaded without entries.
        If My.Computer.FileSystem.FileExists("C:\RhinoDB\RhinoFab.mdf") And My.Computer.FileSystem.FileExists("C:\RhinoDB\Rhino1100.mdf") Then
            If My.Computer.FileSystem.GetFileInfo("C:\RhinoDB\RhinoFab.mdf").LastWriteTime > My.Computer.FileSystem.GetFileInfo("C:\RhinoDB\Rhino1100.mdf").LastWriteTime Then
                z.Entries.Add("C:\RhinoDB\RhinoFab.mdf")
                z.Entries.Add("C:\RhinoDB\RhinoFab_log.ldf")
            Else
                z.Entries.Add("C:\RhinoDB\Rhino1100.mdf")
                z.Entries.Add("C:\RhinoDB\Rhino1100_log.ldf")
            End If
        ElseIf My.Computer.FileSystem.FileExists("C:\RhinoDB\RhinoFab.mdf") And Not My.Computer.FileSystem.FileExists("C:\RhinoDB\Rhino1100.mdf") Then
            z.Entries.Add("C:\RhinoDB\RhinoFab.mdf")
            z.Entries.Add("C:\RhinoDB\RhinoFab_log.ldf")
        ElseIf Not My.Computer.FileSystem.FileExists("C:\RhinoDB\RhinoFab.mdf") And My.Computer.FileSystem.FileExists("C:\RhinoDB\Rhino1100.mdf") Then
            z.Entries.Add("C:\RhinoDB\Rhino1100.mdf")
            z.Entries.Add("C:\RhinoDB\Rhino1100_log.ldf")
        End If
        frmProgress1.lblMessageLabel.Text = "Uploading Databases...."
        UploadZipFile(szZipFilePath, UMID)
        frmProgress1.lblMessageLabel.Text = "Restarting SQL Service...."
        s1.Start()
        s2.Start()
        ' Status keeps what it last read until Refresh.
        s1.Refresh()
        ' Each service is polled every 100 ms until it reports Running.
        Do Until s1.Status.Equals(ServiceProcess.ServiceControllerStatus.Running)
            Thread.Sleep(100)
            s1.Refresh()
        Loop
        s2.Refresh()
        Do Until s2.Status.Equals(ServiceProcess.ServiceControllerStatus.Running)
            Thread.Sleep(100)
            s2.Refresh()
        Loop
        Exit Sub
UpdateErrHandler:
        ' A file locked by another process is retried every 500 ms by running the failing
        ' statement again.
        If Err().Description.Contains("being used by another process") Then
            Threading.Thread.Sleep(500)
            Resume
        End If
        ' Errors whose text contains one of two fixed names, or the application name, skip the
        ' failing statement and continue with the next one.
        If Err().Description.ToUpper.Contains("RHINOFAB") Then
            Resume Next
        End If
        If Err().Description.ToUpper.Contains("GASKETMACHINE") Then
            Resume Next
        End If
        If ApplicationName IsNot Nothing AndAlso Err().Description.ToUpper.Contains(ApplicationName.ToUpper) Then
            Resume Next
        End If
        MsgBox(Err().Description)
        ' Any other error still starts both services again, ignoring errors from that.
        Resume StartServices
StartServices:
        On Error Resume Next
        s1.Start()
        s2.Start()
    End Sub

    ''' <summary>
    ''' Fetches Version.zip from tempDLLocation (a web address or a folder) to a temporary file,
    ''' feeding dlProgress for Timer1. On failure the user is told and False is returned.
    ''' </summary>
    Private Function DownloadFile(Version As String) As Boolean
        Try
            Dim failure As Exception = Nothing
            Dim finished As Boolean
            ' The version is part of the temp file name, so version 5 downloads to "AutoUpdate
            ' 5.zip" in the user's temp folder.
            DownloadedZip = IO.Path.Combine(IO.Path.GetTempPath(), "AutoUpdate " & Version & ".zip")
            Using client As New Net.WebClient
                ' WebClient raises these events on the UI thread's context, so they run while the
                ' loop below pumps messages.
                AddHandler client.DownloadProgressChanged, Sub(s, e) dlProgress = e.ProgressPercentage.ToString
                AddHandler client.DownloadFileCompleted, Sub(s, e)
                                                             failure = e.Error
                                                             finished = True
                                                         End Sub
                frmProgress1.ProgressBar1.Visible = True
                Timer1.Start()
                ' A trailing \ or / is trimmed from the base before "/" is added, so base X\ with
                ' version 5 becomes X/5.zip; Uri accepts a local or network folder as a file
                ' address.
                client.DownloadFileAsync(New Uri(tempDLLocation.TrimEnd("\"c, "/"c) & "/" & Version & ".zip"), DownloadedZip)
                ' DoEvents keeps the form, Timer1 and the WebClient callbacks running until the
                ' completion handler sets finished.
                Do Until finished
                    My.Application.DoEvents()
                    Thread.Sleep(10)
                Loop
            End Using
            ' Errors from the asynchronous download arrive only through the event, so they are
            ' rethrown here to reach the Catch.
            If failure IsNot Nothing Then Throw failure
            dlProgress = "100"
            Return True
        Catch ex As Exception
            ErrorMessage("DownloadFile" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Zips the files standing directly in Folder into a new zip in its Backups\ folder.
    ''' </summary>
    Private Sub ZipFiles(Folder As String)
        Try
            Dim z As New C1ZipFile
            My.Computer.FileSystem.CreateDirectory(Folder & "\Backups\")
            ' A date format without colons gives a valid, sortable file name, and a new zip is
            ' created on each run.
            z.Create(Folder & "\Backups\Backup " & Now.ToString("yyyy-MM-dd HHmmss") & ".zip")
            ' Only files standing directly in Folder are added; subfolders, including Backups
            ' itself, are not included.
            For Each f In IO.Directory.GetFiles(Folder)
                z.Entries.Add(f)
            Next
        Catch ex As Exception
            ErrorMessage("ZipFiles" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the application folder's .dll files, so that the update replaces them.
    ''' </summary>
    Private Sub KillDLLs()
        Try
            ' The first DLL that cannot be deleted ends the loop, so any later DLLs stay in place.
            For Each f In IO.Directory.GetFiles(ApplicationFolder, "*.dll")
                IO.File.Delete(f)
            Next
        Catch ex As Exception
            ErrorMessage("KillDLLs" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Extracts the downloaded update into Folder, replacing the files that are there.
    ''' </summary>
    Private Sub ExtractZip(Folder As String)
        Try
            Dim z As New C1ZipFile
            z.Open(DownloadedZip)
            z.Entries.ExtractFolder(Folder)
        Catch ex As Exception
            ErrorMessage("ExtractZip" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Signs in to Google Drive as the service account whose key file, GoogleDriveKey.json, lies
    ''' beside the program. AUTOUPDATE_DRIVE_URL, when set, replaces Google's Drive address.
    ''' </summary>
    Private Sub InitializeGoogleApi()
        Dim initializer As New Google.Apis.Services.BaseClientService.Initializer
        Dim credential = Google.Apis.Auth.OAuth2.CredentialFactory.FromFile(Of Google.Apis.Auth.OAuth2.ServiceAccountCredential)(GetAppPath() & "\GoogleDriveKey.json")
        ' The DriveFile scope limits the service account to files that this program creates or
        ' opens.
        initializer.HttpClientInitializer = credential.ToGoogleCredential().CreateScoped(DriveService.Scope.DriveFile)
        initializer.ApplicationName = "AutoUpdate"
        ' Environ returns "" for an unset variable, so the default Drive address is kept.
        If Environ("AUTOUPDATE_DRIVE_URL") <> "" Then initializer.BaseUri = Environ("AUTOUPDATE_DRIVE_URL")
        DriveService1 = New DriveService(initializer)
    End Sub

    ''' <summary>
    ''' Uploads the zip to Google Drive as "UMID zip name", so that backups of different machines
    ''' stay apart.
    ''' </summary>
    Private Sub UploadZipFile(ZipPath As String, UMID As String)
        Try
            Dim body As New Data.File
            ' The name is UMID, a space and the part of the path after the last slash, so UMID M7
            ' with path ...\Backups\B.zip gives "M7 B.zip".
            body.Name = UMID & " " & ZipPath.Substring(ZipPath.LastIndexOfAny("\/".ToCharArray()) + 1)
            Using stream As New IO.FileStream(ZipPath, IO.FileMode.Open, IO.FileAccess.Read)
                ' Upload runs synchronously and reports a failure in the returned progress instead
                ' of throwing, so the exception is thrown here to reach the Catch.
                Dim progress = DriveService1.Files.Create(body, stream, "application/zip").Upload()
                If progress.Exception IsNot Nothing Then Throw progress.Exception
            End Using
        Catch ex As Exception
            ErrorMessage("UploadZipFile" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The folder of this executable.
    ''' </summary>
    Function GetAppPath() As String
        Return My.Application.Info.DirectoryPath
    End Function

    ''' <summary>
    ''' Turns Nothing, such as ReadLine's result at end of file, into "", so callers can compare the
    ''' result to "".
    ''' </summary>
    Function NullCheckStr(Value As Object) As String
        If Value Is Nothing Then Return ""
        Return Value.ToString
    End Function

    Sub ErrorMessage(Method As String)
        MsgBox("Error in Method: " & Method & vbCrLf)
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The download fills only the first half of the bar: 80 percent gives 40. An odd
        ' percentage such as 81 gives 40.5, which is rounded when it is stored in the Integer
        ' CurIteration.
        OverallProgress = Val(dlProgress) / 2
        frmProgress1.CurIteration = OverallProgress
        frmProgress1.ProgressBar1.Value = OverallProgress
        frmProgress1.ProgressBar1.Refresh()
        If dlProgress = "100" Then
            Exit Sub
        End If
    End Sub
End Class
