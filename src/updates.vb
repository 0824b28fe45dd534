Imports System.IO

Public Class Updates

    ''' <summary>
    ''' Closing the window at any stage cancels a pending asynchronous file download and then ends
    ''' the whole process with End, so no later timer tick or download callback runs.
    ''' </summary>
    Private Sub Updates_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        WC.CancelAsync()
        WC.Dispose()
        Application.DoEvents()
        End
    End Sub

    Private Sub Updates_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' CommandLineArgs excludes the executable itself, so the installed major and minor
        ' versions come from the second and third arguments; launching with fewer than three
        ' arguments throws here.
        LaunchedFromMajor = My.Application.CommandLineArgs.Item(1)
        LaunchedFromMinor = My.Application.CommandLineArgs.Item(2)
        Me.Text = "Gmail Desktop Notifier " & LaunchedFromMajor & "." & LaunchedFromMinor & " online update"
        Label2.Text = "Gmail Desktop Notifier"
        Label1.Text = "Checking for available updates..."
        Button1.Text = "Cancel"
        ' The button stays disabled in state 1 until the StartUpdate tick finishes reading the
        ' release list and enables it.
        Button1.Enabled = False
        Button1status = 1
    End Sub

    Private LaunchedFromMajor As String
    Private LaunchedFromMinor As String
    ''' <summary>
    ''' Drives Button1_Click: 1 checking, 2 offer update, 3 up to date, 4 downloading (Cancel), 5
    ''' cancelled, 6 finished; a click in state 3, 5 or 6 ends the process.
    ''' </summary>
    Private Button1status As Integer = 0
    ''' <summary>
    ''' WConce does the blocking downloads of the two index files; WC does the per-file asynchronous
    ''' downloads whose events move the progress bar and advance the queue.
    ''' </summary>
    Private WithEvents WConce As New System.Net.WebClient()
    Private WithEvents WC As New System.Net.WebClient()

    Private Sub WC_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles WC.DownloadProgressChanged
        ' Progress is the total of completed file sizes plus the bytes of the current file; the
        ' bound check keeps Value within Maximum, which ProgressBar would reject. Example: Maximum
        ' 1000, 600 already done and 300 received gives 900.
        If DownloadedSoFar + e.BytesReceived <= ProgressBar1.Maximum Then ProgressBar1.Value = DownloadedSoFar + e.BytesReceived
    End Sub

    Private Sub WC_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles WC.DownloadFileCompleted
        WC.Dispose()
        If e.Cancelled Then Exit Sub
        If e.Error IsNot Nothing Then MsgBox(e.Error.Message, MsgBoxStyle.Exclamation, "Gmail Desktop Notifier") : End
        ' Downloader_Tick advances CurrentDownloadedFileInArray right after starting a download,
        ' so the file that just finished sits one index back; with the pointer at 3, the size of
        ' entry 2 is added.
        DownloadedSoFar = DownloadedSoFar + FileSizes(CurrentDownloadedFileInArray - 1)
        Application.DoEvents()
        ' Clearing the flag lets the next Downloader tick start the following file, keeping
        ' downloads one at a time.
        DownloadInProgress = False
        ' Reached here when the final list entry was the one downloaded; if trailing entries are
        ' unchanged, Downloader_Tick reaches the end of the queue instead.
        If CurrentDownloadedFileInArray >= ArrayID + 1 Then DownloadCompleted()
    End Sub

#Region "Common Subs"
    ''' <summary>
    ''' Runs once the queue pointer passes the last entry, reached from either the completion
    ''' handler or Downloader_Tick; it stops the Downloader timer before the slow steps below.
    ''' </summary>
    Private Sub DownloadCompleted()

        'recording the update's result
        saveS("RECENT-UPDATE-CHECK-RESULT", "UPDATED OK", SoftwareMajorToBeInstalled)

        Downloader.Enabled = False
        ProgressBar1.Value = ProgressBar1.Maximum
        Label1.Text = "Finishing..."
        Button1.Enabled = False
        'giving time for setup.exe and other apps to terminate
        Dim I As Integer
        ' About a second of 10 ms sleeps, pumping messages between them so the window keeps
        ' repainting.
        For I = 0 To 100
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        Next

        Dim DesktopShortcut As Boolean = False
        Dim filepath As String
        filepath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\Gmail Desktop Notifier " & SoftwareMajorToBeInstalled & ".lnk"
        ' Whether a desktop shortcut existed beforehand is remembered because shortcutsCore below
        ' recreates the shortcuts; a desktop one the user did not have is then deleted again.
        If File.Exists(filepath) Then DesktopShortcut = True

        'restarting service if it was running few secs ago
        restartRunningServices()
        'writing new copy's registry entries
        uninstallRegistry(True, SoftwareMajorToBeInstalled, SoftwareMinorToBeInstalled)
        'removing old copy's shortcuts
        shortcutsCore(False, SoftwareMajorToBeInstalled, SoftwareMinorToBeInstalled)
        'creating new copy's shortcusts
        shortcutsCore(True, SoftwareMajorToBeInstalled, SoftwareMinorToBeInstalled)

        If Not DesktopShortcut Then If File.Exists(filepath) Then File.Delete(filepath)
        refreshDesktop()

        'update version text file
        Dim sw As New StreamWriter(SoftwarePFfolder & "\major.txt", False)
        sw.WriteLine(SoftwareMajorToBeInstalled)
        sw.Close()
        sw = New StreamWriter(SoftwarePFfolder & "\minor.txt", False)
        sw.WriteLine(SoftwareMinorToBeInstalled)
        sw.Close()
        Button1.Enabled = True
        Button1.Text = "Close"
        Button1status = 6
        Label1.Text = "Update complete." & vbNewLine & "Gmail Desktop Notifier updated to version " & SoftwareMajorToBeInstalled & "." & SoftwareMinorToBeInstalled
        ProgressBar1.Visible = False
        Process.Start("http://notifier.example?mode=updates")
    End Sub

    ''' <summary>
    ''' The timer disables itself on its first tick, so the check runs only once per launch.
    ''' </summary>
    Private Sub StartUpdate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartUpdate.Tick
        StartUpdate.Enabled = False
        Application.DoEvents()

        ' A copy left from an earlier run is removed first, so the existence check after the
        ' download reflects this attempt only.
        If CheckFile(System.IO.Path.GetTempPath & "index.txt") Then Kill(System.IO.Path.GetTempPath & "index.txt")
        Try
            WConce.DownloadFile(New System.Uri("http://notifier.example/gmailnotif/\" & "index.txt"), System.IO.Path.GetTempPath & "index.txt")
        Catch ex As Exception
            MsgBox(ex.Message.ToString, MsgBoxStyle.Exclamation, "Gmail Desktop Notifier")
            End
        End Try

        If Not CheckFile(System.IO.Path.GetTempPath & "index.txt") Then
            MsgBox("Can't connect to our server. If other programs works fine with the internet then it is your firewall or antivirus blocking connection of the installer. If other programs can't connect to the internet too then it is probably internet connection failure - try again later.", MsgBoxStyle.Exclamation) : End
        End If
        Dim releaseDate, s As String
        Dim myMajor, myMinor As Integer
        Dim NewerFound As Boolean = False
        Dim sr As New StreamReader(System.IO.Path.GetTempPath & "index.txt")
        Do Until sr.EndOfStream
            Try
                s = sr.ReadLine
                releaseDate = Split(s, "|")(1)
                s = Split(s, "|")(0)
                myMajor = Split(s, ".")(0)
                myMinor = Split(s, ".")(1)
                If myMajor > LaunchedFromMajor Or (myMajor = LaunchedFromMajor And myMinor > LaunchedFromMinor) Then
                    ComboBox1.Items.Add(s)
                    NewerFound = True
                End If
            Catch ex As Exception
                MsgBox("Can't read from the web file #3. Try to re-install the software.", MsgBoxStyle.Exclamation)
                End
            End Try
        Loop
        sr.Close()
        ' The first newer version in file order is preselected.
        If ComboBox1.Items.Count > 0 Then ComboBox1.SelectedIndex = 0

        If Not NewerFound Then
            saveS("RECENT-UPDATE-CHECK-RESULT", "UP TO DATE", LaunchedFromMajor)
            Label1.Text = "Application is up to date."
            Button1status = 3
            Button1.Text = "Close"
        Else
            saveS("RECENT-UPDATE-CHECK-RESULT", "UPDATES FOUND", LaunchedFromMajor)
            ComboBox1.Visible = True
            Label1.Text = "Updates available. Select version below to install."
            Button1status = 2
            Button1.Text = "Update"
        End If
        Button1.Enabled = True
    End Sub

    ''' <summary>
    ''' Entered from the Update click once the chosen version shares the running major, it fetches
    ''' that version's file list, hashes local copies to pick the files to download, sizes the
    ''' progress bar and hands over to the Downloader timer.
    ''' </summary>
    Private Sub visibleUpdateCheck()

        ComboBox1.Visible = False
        ProgressBar1.Visible = True
        Button1.Text = "Cancel"
        Button1status = 4
        ComboBox1.Enabled = False
        SoftwareMajorToBeInstalled = Split(ComboBox1.Text, ".")(0)
        SoftwareMinorToBeInstalled = Split(ComboBox1.Text, ".")(1)

        ' Because other majors are routed to a separate install in Button1_Click, these paths name
        ' the folders of the copy already installed.
        SoftwareSettingsPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\gmailnotif" & SoftwareMajorToBeInstalled
        SoftwarePFfolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\gmailnotif" & SoftwareMajorToBeInstalled & "_program_files"

        saveS("RECENT-UPDATE-CHECK", getUnixTime(DateTime.UtcNow), LaunchedFromMajor)
        ' ERROR is stored before any work, so an exit during the update leaves ERROR recorded;
        ' only DownloadCompleted replaces it with UPDATED OK.
        saveS("RECENT-UPDATE-CHECK-RESULT", "ERROR", LaunchedFromMajor)

        Label1.Text = "Getting list of files..."
        Application.DoEvents()

        Dim filepath As String = System.IO.Path.GetTempPath & "index" & SoftwareMajorToBeInstalled & "." & SoftwareMinorToBeInstalled & ".txt"
        If CheckFile(filepath) Then Kill(filepath)

        Try
            WConce.DownloadFile(New System.Uri("http://notifier.example/gmailnotif/\" & "index" & SoftwareMajorToBeInstalled & "." & SoftwareMinorToBeInstalled & ".txt"), filepath)
        Catch ex As Exception
            MsgBox(ex.Message.ToString, MsgBoxStyle.Exclamation, "Gmail Desktop Notifier")
            End
        End Try

        ArrayID = 0
        Dim md5, s As String
        Dim FilesChanged As Integer = 0
        Dim sr As New StreamReader(filepath)
        ' The list is a sequence of five-line records: a leading line read into s, then folder,
        ' file name, size and MD5. The loop stops once ReadLine returns Nothing at end of stream;
        ' that last pass leaves a slot with an empty name, which is skipped.
        Do
            Try
                s = sr.ReadLine()
                FileFolders(ArrayID) = sr.ReadLine()
                FileNames(ArrayID) = sr.ReadLine()
                FileSizes(ArrayID) = sr.ReadLine()
                FileMD5s(ArrayID) = sr.ReadLine()
                FileChanged(ArrayID) = False
                If Len(FileNames(ArrayID)) > 0 Then
                    s = FileFolders(ArrayID)
                    ' s becomes the relative folder wrapped in separators: folder bin gives \bin\,
                    ' an empty folder gives a lone backslash, so both join directly between
                    ' SoftwarePFfolder and the name.
                    If Len(FileFolders(ArrayID)) > 0 Then s = "\" & s & "\" Else s = s & "\"
                    ' Entries whose folder or name resolve outside the program folder, for example
                    ' through .. segments, throw here and are caught below like any unreadable
                    ' record, ending the process.
                    If Not IsInsideFolder(SoftwarePFfolder, SoftwarePFfolder & s) OrElse Not IsInsideFolder(SoftwarePFfolder, SoftwarePFfolder & s & FileNames(ArrayID)) Then
                        Throw New InvalidDataException()
                    End If

                    ' A file is queued when it is missing or its MD5 text differs from the listed
                    ' one; the comparison is exact, so the hash text must match in format and
                    ' case.
                    If CheckFile(SoftwarePFfolder & s & FileNames(ArrayID)) Then
                        md5 = MD5_Hash(SoftwarePFfolder & s & FileNames(ArrayID))
                        If md5 <> FileMD5s(ArrayID) Then
                            FilesChanged = FilesChanged + 1
                            FileChanged(ArrayID) = True
                        End If
                    Else
                        FilesChanged = FilesChanged + 1
                        FileChanged(ArrayID) = True
                    End If
                End If

                ArrayID = ArrayID + 1
                ' The arrays grow by one slot per record so the next pass has room; the first pass
                ' needs them to hold at least one slot already.
                ReDim Preserve FileFolders(ArrayID), FileNames(ArrayID), FileSizes(ArrayID), FileMD5s(ArrayID), FileChanged(ArrayID)
            Catch ex As Exception
                MsgBox("Can't read from the web file #4. Try to re-install the software.", MsgBoxStyle.Exclamation)
                End
            End Try
        Loop While Not s Is Nothing
        sr.Close()

        ' After the loop ArrayID equals the real record count plus one, for the terminating pass,
        ' so subtracting two yields the last valid index. Example: two records give three passes,
        ' ArrayID 3, last index 1.
        ArrayID = ArrayID - 2
        TotalSize2download = 0
        For I As Integer = 0 To ArrayID
            If FileChanged(I) Then TotalSize2download = TotalSize2download + FileSizes(I)
        Next

        ProgressBar1.Minimum = 0
        ' Maximum is the total size of only the files to be downloaded, matching the sums built in
        ' the progress handler.
        ProgressBar1.Maximum = TotalSize2download

        CurrentDownloadedFileInArray = 0
        DownloadedSoFar = 0
        Label1.Text = "Updating files..."
        ' Paired with restartRunningServices in DownloadCompleted, which runs after the last file
        ' arrives.
        stopRunningServices()
        Downloader.Enabled = True
    End Sub

    ''' <summary>
    ''' Both paths are normalised with GetFullPath and compared by prefix; the root always ends in
    ''' one separator, so a sibling such as C:\app_program_files2 is not taken as inside
    ''' C:\app_program_files. Case is ignored.
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseFolder As String, ByVal target As String) As Boolean
        Dim root As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim full As String = Path.GetFullPath(target)
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Polled by the Downloader timer, each tick either waits for the running download, finishes
    ''' the queue, skips one unchanged entry, or starts exactly one download.
    ''' </summary>
    Private Sub Downloader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Downloader.Tick
        Application.DoEvents()
        If DownloadInProgress Then Exit Sub
        If CurrentDownloadedFileInArray >= ArrayID + 1 Then DownloadCompleted() : Exit Sub

        'skipping files that doesn't need to be downloaded
        If Not FileChanged(CurrentDownloadedFileInArray) Then CurrentDownloadedFileInArray = CurrentDownloadedFileInArray + 1 : Exit Sub
        DownloadInProgress = True

        Dim localFolder As String
        Dim urlFolder As String = FileFolders(CurrentDownloadedFileInArray)
        Dim folders = Split(urlFolder, "\")
        ' The folder chain is created one level at a time by changing the working directory, so
        ' folder a\b creates a, then b inside it, under SoftwarePFfolder.
        ChDir(SoftwarePFfolder)
        For Each item As String In folders
            If Len(item) > 0 Then
                If Not CheckFolder(item) Then MkDir(item)
                ChDir(item)
            End If
        Next

        localFolder = FileFolders(CurrentDownloadedFileInArray)
        If Len(localFolder) > 0 Then localFolder = localFolder & "\"
        urlFolder = FileFolders(CurrentDownloadedFileInArray)
        ' The same folder becomes a URL path: a\b turns into a/b/ after the version directory,
        ' while the local target keeps backslashes.
        urlFolder = urlFolder.Replace("\", "/")
        If Len(urlFolder) > 0 Then urlFolder = urlFolder & "/"
        Dim fileUrl As String
        Try
            fileUrl = "http://notifier.example/gmailnotif/" & SoftwareMajorToBeInstalled & "." & SoftwareMinorToBeInstalled & "/" & urlFolder & FileNames(CurrentDownloadedFileInArray)
            WC.DownloadFileAsync(New System.Uri(fileUrl), SoftwarePFfolder & "\" & localFolder & FileNames(CurrentDownloadedFileInArray))
        Catch ex As Exception
            MsgBox(ex.Message.ToString, MsgBoxStyle.Exclamation, "Gmail Desktop Notifier")
            End
        End Try
        ' The pointer moves on at once, so the completion handler finds the finished file at the
        ' previous index.
        CurrentDownloadedFileInArray = CurrentDownloadedFileInArray + 1
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If Button1status = 3 Then End

        If Button1status = 2 Then 'it is UPDATE click
            Dim newMajor As String
            Dim newMinor As String
            newMajor = Split(ComboBox1.Text, ".")(0)
            newMinor = Split(ComboBox1.Text, ".")(1)

            'checking if new release in updates is compatable or it is at another major number for new install only
            If newMajor <> LaunchedFromMajor Then
                ' A different major is not patched in place; confirming restarts this executable
                ' without arguments and ends this process.
                If MsgBox("Selected version available for UPGRADE only. It means that new (separate) copy of Gmail Desktop Notifier " & newMajor & "." & newMinor & " will be installed. You can uninstall old version " & LaunchedFromMajor & "." & LaunchedFromMinor & " later. Would you like to run setup program?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "Gmail Desktop Notifier") = vbNo Then
                    Exit Sub
                End If
                Process.Start(Application.ExecutablePath)
                End
            End If

            visibleUpdateCheck()

            Exit Sub
        End If

        If Button1status = 4 Then
            'running Cancel code
            Downloader.Enabled = False
            WC.CancelAsync()
            WC.Dispose()
            Button1.Text = "Close"
            Button1status = 5
            Exit Sub
        End If

        If Button1status = 5 Then End

        If Button1status = 6 Then End
    End Sub

#End Region

End Class
