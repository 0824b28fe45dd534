Imports System.Net
Imports System.IO

Public Class Installer

    ''' <summary>
    ''' Button1_Click reads this to pick its action; each stage of the setup sets the next value.
    ''' </summary>
    Dim ButtonAction As Integer = 0
    '1 - start installation
    '2 - stop installation
    '3 - open in web URL when installatio is complete and exit
    '4 - close when closeing button pressed

    Private WithEvents WC As New System.Net.WebClient
    ''' <summary>
    ''' WConce makes the blocking downloads of the version list and the file list, while WC makes
    ''' the async per-file downloads driven by the Downloader timer.
    ''' </summary>
    Private WithEvents WConce As New System.Net.WebClient

    ''' <summary>
    ''' Runs once after the form shows: it disables its own timer so it won't fire again, then fills
    ''' ComboBox1 from the server's version list before Install can be clicked.
    ''' </summary>
    Private Sub ProgramStartTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProgramStartTimer.Tick
        ProgramStartTimer.Enabled = False
        Application.DoEvents()
        Button1.Text = "Install"
        Button1.Enabled = False

        upDateStatus("Checking internet connection...")

        ' Removes any leftover index.txt first, so the CheckFile test after the download only
        ' passes for a file fetched in this run.
        If CheckFile(System.IO.Path.GetTempPath & "index.txt") = True Then
            Kill(System.IO.Path.GetTempPath & "index.txt")
        End If

        Try
            WConce.DownloadFile(New Uri("http://notifier.example/gmailnotif/" & "\index.txt"), System.IO.Path.GetTempPath & "index.txt")
        Catch ex As Exception
            MsgBox(ex.Message.ToString, MsgBoxStyle.Exclamation, "Gmail Desktop Notifier")
            End
        End Try

        If CheckFile(System.IO.Path.GetTempPath & "index.txt") = False Then
            MsgBox("Can't connect to our server. If other programs works fine with the internet then it is your firewall or antivirus blocking connection of the installer. If other programs can't connect to the internet too then it is probably internet connection failure - try again later.", MsgBoxStyle.Exclamation)
            End
        End If

        Dim MyReader2 As System.IO.StreamReader = New _
        System.IO.StreamReader(System.IO.Path.GetTempPath & "index.txt")
        Dim templine As String
        While (MyReader2.EndOfStream = False)
            Try
                templine = MyReader2.ReadLine
                ' Only the text before the first "|" is kept, so a line such as "3.2|extra" lists
                ' "3.2".
                templine = Split(templine, "|")(0)
                ComboBox1.Items.Add(templine)
            Catch ex As Exception
                MsgBox("Can't read from the web file #1. Try to re-download setup file again.", MsgBoxStyle.Exclamation)
                End
            End Try
        End While
        MyReader2.Close()

        ' Selecting the first entry raises SelectedIndexChanged, which sets the major and minor
        ' version before Install is enabled.
        If ComboBox1.Items.Count > 0 Then
            ComboBox1.SelectedIndex = 0
        End If

        upDateStatus("Click button below to begin installation.")
        Button1.Enabled = True
        ButtonAction = 1
    End Sub

    ''' <summary>
    ''' Cancels any pending async download before End ends the process.
    ''' </summary>
    Private Sub Installer_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        WC.CancelAsync()
        Application.DoEvents()
        WC.Dispose()
        Application.DoEvents()
        End
    End Sub

    Private Sub Installer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Label1.Text = "Gmail Desktop Notifier"
        Me.Text = "Setup"
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If ButtonAction = 1 Then
            StartInstallation()
        ElseIf ButtonAction = 2 Then
            upDateStatus("User cancelled installation.")

            Downloader.Enabled = False
            WC.CancelAsync()
            Application.DoEvents()
            WC.Dispose()
            Application.DoEvents()

            ButtonAction = 4
            Button1.Text = "Close"
        ElseIf ButtonAction = 3 Then
            System.Diagnostics.Process.Start("http://notifier.example?mode=afterinstall")
            End
        ElseIf ButtonAction = 4 Then
            End
        End If
    End Sub

    Dim RememberWhere2copy As String
    ''' <summary>
    ''' Splits the chosen entry on dots: "3.2" gives major "3" and minor "2".
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        Dim ses As String
        ses = ComboBox1.Items.Item(ComboBox1.SelectedIndex).ToString

        SoftwareMajorToBeInstalled = Split(ses, ".")(0)
        SoftwareMinorToBeInstalled = Split(ses, ".")(1)
    End Sub

    Private Sub upDateStatus(ByVal status As String)
        StatusInformation.Text = status
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates the settings and program folders, fetches the file list for the chosen version,
    ''' fills the parallel file arrays, then starts the Downloader timer, which does the per-file
    ''' work.
    ''' </summary>
    Private Sub StartInstallation()
        SoftwareSettingsPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\gmailnotif" & SoftwareMajorToBeInstalled
        SoftwarePFfolder = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\gmailnotif" & SoftwareMajorToBeInstalled & "_program_files"

        Dim Dir As New DirectoryInfo(SoftwareSettingsPath)
        If Not Dir.Exists Then
            Try
                MkDir(SoftwareSettingsPath)
            Catch ex As Exception
                MsgBox("Can't create settings folder!" & vbCrLf & ex.Message.ToString & vbCrLf & SoftwareSettingsPath, MsgBoxStyle.Critical)
                End
            End Try
        End If

        Dim Dir2 As New DirectoryInfo(SoftwarePFfolder)
        If Not Dir2.Exists Then
            Try
                MkDir(SoftwarePFfolder)
            Catch ex As Exception
                MsgBox("Can't create program files folder!" & vbCrLf & ex.Message.ToString & vbCrLf & SoftwarePFfolder, MsgBoxStyle.Critical)
                End
            End Try
        End If

        ComboBox1.Enabled = False
        Button1.Text = "Stop"
        ButtonAction = 2
        Application.DoEvents()

        upDateStatus("Stopping running services...")
        stopRunningServices()

        upDateStatus("Getting download list...")

        Dim web2download As String
        ' The list is named from both version parts, e.g. index3.2.txt for version 3.2.
        web2download = System.IO.Path.GetTempPath & "index" & SoftwareMajorToBeInstalled & "." & SoftwareMinorToBeInstalled & ".txt"

        If CheckFile(web2download) Then
            Kill(web2download)
        End If

        Try
            WConce.DownloadFile(New Uri("http://notifier.example/gmailnotif/" & "\index" & SoftwareMajorToBeInstalled & "." & SoftwareMinorToBeInstalled & ".txt"), web2download)
        Catch ex As Exception
            MsgBox(ex.Message.ToString, MsgBoxStyle.Exclamation, "Gmail Desktop Notifier")
            End
        End Try

        upDateStatus("Processing download list...")
        ArrayID = 0
        Dim MyReader2 As System.IO.StreamReader = New _
                System.IO.StreamReader(web2download)

        Dim templine As String

        ' Each record is five lines: one line that is read but not stored, then folder, name, size
        ' and MD5. Every pass also grows the arrays by one, so the next slot exists before it is
        ' written.
        Do
            Try
                templine = MyReader2.ReadLine

                FileFolders(ArrayID) = MyReader2.ReadLine
                FileNames(ArrayID) = MyReader2.ReadLine
                FileSizes(ArrayID) = MyReader2.ReadLine
                FileMD5s(ArrayID) = MyReader2.ReadLine
                ArrayID += 1

                ReDim Preserve FileFolders(0 To ArrayID)
                ReDim Preserve FileNames(0 To ArrayID)
                ReDim Preserve FileSizes(0 To ArrayID)
                ReDim Preserve FileMD5s(0 To ArrayID)
            Catch ex As Exception
                MsgBox("Can't read from the web file #2. Try to re-download setup file again.", MsgBoxStyle.Exclamation)
                End
            End Try
        Loop While templine IsNot Nothing
        MyReader2.Close()
        ' Turns ArrayID into the last valid index: with two records the loop ends at 3, and 3 - 2
        ' = 1, so entries 0 and 1 are used.
        ArrayID = ArrayID - 2

        TotalSize2download = 0
        For i = 0 To ArrayID
            TotalSize2download = TotalSize2download + FileSizes(i)
        Next

        ProgressBar1.Minimum = 0
        ' The bar is scaled to the summed byte sizes, so the download progress handlers can add
        ' raw byte counts to it.
        ProgressBar1.Maximum = TotalSize2download
        CurrentDownloadedFileInArray = 0
        DownloadedSoFar = 0

        Downloader.Enabled = True

        upDateStatus("Installing program files...")
    End Sub

    ''' <summary>
    ''' Each tick starts at most one async download. DownloadInProgress blocks new starts until
    ''' WC_DownloadFileCompleted clears it, so the files arrive one at a time in list order.
    ''' </summary>
    Private Sub Downloader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Downloader.Tick
        Application.DoEvents()

        If DownloadInProgress = True Then
            Exit Sub
        End If

        ' Once every entry has been started, later ticks do nothing until the last completion
        ' turns the timer off.
        If CurrentDownloadedFileInArray > ArrayID Then
            Exit Sub
        End If

        DownloadInProgress = True
        Application.DoEvents()

        ' ''create folders if not exists
        Dim CreateThisSubFolder As String
        CreateThisSubFolder = FileFolders(CurrentDownloadedFileInArray)
        Dim MyFolders As Object = Split(CreateThisSubFolder, "\")

        Dim CheckedPath As String = SoftwarePFfolder
        ' Each folder step is rebuilt under SoftwarePFfolder and checked, so a name such as ".."
        ' that would leave the program folder ends the setup.
        For Each OneFold As String In MyFolders
            If Len(OneFold) > 0 Then
                CheckedPath = CheckedPath & "\" & OneFold
                If Not IsUnderFolder(SoftwarePFfolder, CheckedPath, True) Then
                    MsgBox("Can't read from the web file #2. Try to re-download setup file again.", MsgBoxStyle.Exclamation)
                    End
                End If
            End If
        Next
        ' The full target path must lie strictly inside the program folder; the folder itself is
        ' not allowed as a file target.
        If Not IsUnderFolder(SoftwarePFfolder, CheckedPath & "\" & FileNames(CurrentDownloadedFileInArray), False) Then
            MsgBox("Can't read from the web file #2. Try to re-download setup file again.", MsgBoxStyle.Exclamation)
            End
        End If

        ' MkDir and ChDir below work on relative names, so the current directory is walked down
        ' from the program folder one part at a time, creating missing parts.
        ChDir(SoftwarePFfolder)

        For Each OneFold As String In MyFolders
            If Len(OneFold) > 0 Then
                If CheckFolder(OneFold) = False Then
                    MkDir(OneFold)
                End If
                ChDir(OneFold)
            End If
        Next

        Dim DefinedFolder As String
        DefinedFolder = FileFolders(CurrentDownloadedFileInArray)
        If Len(DefinedFolder) > 0 Then
            DefinedFolder = DefinedFolder & "\"
        End If

        CreateThisSubFolder = FileFolders(CurrentDownloadedFileInArray)
        ' The URL uses forward slashes, so "sub\dir" becomes "sub/dir/" under the version's folder
        ' on the server.
        CreateThisSubFolder = CreateThisSubFolder.Replace("\", "/")
        If Len(CreateThisSubFolder) > 0 Then
            CreateThisSubFolder = CreateThisSubFolder & "/"
        End If

        Dim fileUrl As String
        Try
            ' Saved in a field so the completion handler knows where to copy the temp file, since
            ' the async call returns before the download ends.
            RememberWhere2copy = SoftwarePFfolder & "\" & DefinedFolder & FileNames(CurrentDownloadedFileInArray)
            fileUrl = "http://notifier.example/gmailnotif/" & SoftwareMajorToBeInstalled & "." & SoftwareMinorToBeInstalled & "/" & CreateThisSubFolder & FileNames(CurrentDownloadedFileInArray)
            ' Every file is first downloaded to the same temp file, download_temp. That only works
            ' because a single download runs at a time.
            WC.DownloadFileAsync(New Uri(fileUrl), System.IO.Path.GetTempPath & "download_temp")
        Catch ex As Exception
            MsgBox(ex.Message.ToString, MsgBoxStyle.Exclamation, "Gmail Desktop Notifier")
            End
        End Try

        ' The index moves forward as soon as the download starts, so the completion handler reads
        ' the current file's size at index - 1.
        CurrentDownloadedFileInArray += 1

    End Sub

    ''' <summary>
    ''' GetFullPath resolves ".." parts before comparing. The compare ignores case, and the
    ''' separator appended to root stops a sibling such as "...\gmailnotif3_program_filesX" from
    ''' matching. A path that GetFullPath rejects gives False.
    ''' </summary>
    Private Function IsUnderFolder(ByVal baseFolder As String, ByVal candidate As String, ByVal allowBase As Boolean) As Boolean
        Try
            Dim root As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar)
            Dim full As String = Path.GetFullPath(candidate).TrimEnd(Path.DirectorySeparatorChar)
            If allowBase AndAlso String.Equals(full, root, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            Return full.StartsWith(root & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub WC_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles WC.DownloadFileCompleted
        WC.Dispose()

        ' A cancel returns before DownloadInProgress is cleared, so the timer starts no further
        ' file.
        If e.Cancelled Then
            Exit Sub
        End If
        If e.Error IsNot Nothing Then
            MsgBox(e.Error.Message, MsgBoxStyle.Exclamation, "Gmail Desktop Notifier")
            End
        End If

        ' Adds the finished file's listed size, not the bytes actually received, so the bar lands
        ' on the list's totals.
        DownloadedSoFar = DownloadedSoFar + FileSizes(CurrentDownloadedFileInArray - 1)
        ProgressBar1.Value = DownloadedSoFar
        Application.DoEvents()

        ' Overwrites any existing file at the target.
        File.Copy(System.IO.Path.GetTempPath & "download_temp", RememberWhere2copy, True)

        DownloadInProgress = False
        ' Only the completion of the last list entry, ArrayID + 1, finishes the installation.
        If CurrentDownloadedFileInArray = ArrayID + 1 Then
            'end of array reached!
            Downloader.Enabled = False
            Application.DoEvents()
            completeInstallation()
        End If

    End Sub

    Private Sub WC_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles WC.DownloadProgressChanged
        ' Skips updates that would go past Maximum, since the ProgressBar throws when Value is set
        ' outside its range.
        If DownloadedSoFar + e.BytesReceived <= ProgressBar1.Maximum Then
            ProgressBar1.Value = DownloadedSoFar + e.BytesReceived
        End If
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Called once, after the last file is copied. It runs the install steps, switches Button1 to
    ''' its final action and records the installed version.
    ''' </summary>
    Private Sub completeInstallation()
        ProgressBar1.Value = ProgressBar1.Maximum

        Button1.Enabled = False

        upDateStatus("Finishing installation...")

        ' A pause of about one second (101 steps of 10 ms) that keeps the window responsive.
        For i = 0 To 100
            System.Threading.Thread.Sleep(10)
            Application.DoEvents()
        Next

        Button1.Enabled = True
        Application.DoEvents()

        installHelper(SoftwareMajorToBeInstalled, SoftwareMinorToBeInstalled)

        refreshDesktop()

        ButtonAction = 3
        upDateStatus("Installation complete.")
        Button1.Text = "Close"

        saveS("INSTALLATION-COMPLETED-OK", getUnixTime(Date.UtcNow), SoftwareMajorToBeInstalled)

        Dim writer As System.IO.StreamWriter
        ' major.txt and minor.txt in the program folder are overwritten with the version just
        ' installed.
        writer = New System.IO.StreamWriter(SoftwarePFfolder & "\major.txt", False)
        writer.WriteLine(SoftwareMajorToBeInstalled)
        writer.Close()
        writer = New System.IO.StreamWriter(SoftwarePFfolder & "\minor.txt", False)
        writer.WriteLine(SoftwareMinorToBeInstalled)
        writer.Close()
    End Sub

End Class
