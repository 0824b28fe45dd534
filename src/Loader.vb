''' <summary>
''' Dispatches on the first command-line argument to run one of several modes: installing,
''' uninstalling, checking for updates, or recording a file manifest of the program folder.
''' Installing, uninstalling and updating first copy the running executable to the temp folder under
''' a randomised name, start that copy with a "_daemon" argument, and end the current process. The
''' copy then shows the Installer or Updates form or runs the uninstall or hidden check itself. The
''' uninstall and hidden-check modes read the major and minor version from arguments 1 and 2 and
''' build settings paths from the major number.
''' </summary>
Public Class Loader
    Dim LaunchedFromMajor As String
    Dim LaunchedFromMinor As String
    Private Sub getCurrentCondition()
        ' The manifest is deleted and recreated empty here, because getFilesInFolder opens it in
        ' append mode and would otherwise add to an older run's records.
        If CheckFile(System.IO.Path.GetTempPath + "current_condition.txt") Then Kill(System.IO.Path.GetTempPath + "current_condition.txt")
        Dim objWriter As New System.IO.StreamWriter(System.IO.Path.GetTempPath + "current_condition.txt", True)
        objWriter.Close()
        ' Root-folder files are written before any subfolder. This records them under an empty
        ' relative folder name.
        getFilesInFolder(Application.StartupPath)
        ScanFolders(Application.StartupPath)
    End Sub
    ''' <summary>
    ''' Post-order walk: each subfolder's descendants are recorded before the subfolder's own files.
    ''' Deeper folders therefore appear earlier in the manifest.
    ''' </summary>
    Private Sub ScanFolders(ByVal FolderPath As String) 'recursive do not loop!
        Dim fs, f, sf, m
        fs = CreateObject("Scripting.FileSystemObject")
        f = fs.GetFolder(FolderPath) : sf = f.SubFolders
        For Each m In sf
            ScanFolders(m.Path)
            getFilesInFolder(m.path)
        Next
    End Sub
    ''' <summary>
    ''' Appends one five-line record per file in FN: a separator line, the folder path relative to
    ''' the startup path, the lowercased file name, the size, and MD5_Hash of the full path.
    ''' </summary>
    Private Sub getFilesInFolder(ByVal FN As String)
        Dim objWriter As New System.IO.StreamWriter(System.IO.Path.GetTempPath + "current_condition.txt", True)
        ' Strips the startup path and its trailing backslash. With startup "C:\App" (length 6) and
        ' FN "C:\App\data\img", Mid starts at 8 and gives "data\img". For FN equal to the startup
        ' path the result is "".
        Dim initName As String = Mid(FN, Len(Application.StartupPath) + 2, Len(FN))
        Dim fs As Object
        Dim f As Object
        Dim fc As Object
        Dim fl As Object
        fs = CreateObject("Scripting.FileSystemObject")
        f = fs.GetFolder(FN)
        fc = f.Files
        For Each fl In fc
            ' A name containing a space only raises a warning. The file is still recorded below.
            If InStr(fl.Name.ToString, " ") > 0 Then MsgBox(fl.Name.ToString + vbCrLf + "No spaces in file names, please!", vbCritical)
            objWriter.WriteLine("##############################################")
            objWriter.WriteLine(initName)
            objWriter.WriteLine(fl.Name.ToString.ToLower)
            objWriter.WriteLine(fl.size)
            objWriter.WriteLine(MD5_Hash(FN + "\" & fl.Name))
        Next
        f = Nothing
        fs = Nothing
        objWriter.Close()
    End Sub
    Private Sub currentCondition()
        ' End terminates the whole process. A leftover version file in the startup folder stops
        ' the mode before anything is written.
        If CheckFile(Application.StartupPath + "\major.txt") Then MsgBox("major.txt exists in the same folder! Wrong!", vbCritical) : End
        If CheckFile(Application.StartupPath + "\minor.txt") Then MsgBox("minor.txt exists in the same folder! Wrong!", vbCritical) : End
        Dim MAj, Min As String
        MAj = InputBox("What is the MAJOR version?", "Gmail Desktop Notifier")
        Min = InputBox("What is the MINOR version?", "Gmail Desktop Notifier")
        ' Or evaluates both sides, so either answer being empty aborts, which includes pressing
        ' Cancel.
        If Len(MAj) = 0 Or Len(Min) = 0 Then MsgBox("Wrong") : End
        getCurrentCondition()
        ' Majors "3" and minor "2" give "index3.2.txt" on the desktop.
        Dim strTextFileToCreate As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) + "\index" + MAj + "." + Min + ".txt"
        If System.IO.File.Exists(strTextFileToCreate) Then
            Try
                Kill(strTextFileToCreate)
            Catch ex As Exception
                MsgBox("Cant kill " + strTextFileToCreate + vbCrLf + ex.Message.ToString, MsgBoxStyle.Critical)
            End Try
        End If
        ' The executable is copied to the desktop with overwrite. Unlike the index copy below, it
        ' is outside the Try, so a failure here is not caught by the message box.
        System.IO.File.Copy(Application.ExecutablePath, Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) + "\gmailnotif.exe", True)
        Try
            ' This copy does not overwrite. If the Kill above failed, it throws and the catch
            ' reports it.
            System.IO.File.Copy(System.IO.Path.GetTempPath + "current_condition.txt", strTextFileToCreate)
            MsgBox("Current file/folder condition recorded! Text file has been created on your desktop. Copy it with the program files (!) to the server, and be happy.", MsgBoxStyle.Information)
            MsgBox("Don't forget to update MAIN INDEX.DAT file! And the SETUP.EXE file (see on desktop too).", vbCritical)
            refreshDesktop()
        Catch ex As Exception
            MsgBox("Failed to create/copy file on your Desktop." + vbCrLf + ex.Message.ToString, MsgBoxStyle.Critical)
        End Try
        End
    End Sub
    Private Sub uninstallProcedure()
        LaunchedFromMajor = My.Application.CommandLineArgs.Item(1)
        LaunchedFromMinor = My.Application.CommandLineArgs.Item(2)
        ' A major of "3" gives "<AppData>\gmailnotif3" here and
        ' "<AppData>\gmailnotif3_program_files" below.
        SoftwareSettingsPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\gmailnotif" & LaunchedFromMajor
        SoftwarePFfolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\" + "gmailnotif" + LaunchedFromMajor + "_program_files"
        ' Answering No ends the process before uninstallHelper or any deletion runs.
        If MsgBox("Are you sure you wish to remove Gmail Desktop Notifier " + LaunchedFromMajor + "." + LaunchedFromMinor + " from your computer?", MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "Gmail Desktop Notifier") = MsgBoxResult.No Then End
        uninstallHelper(LaunchedFromMajor, LaunchedFromMinor)
        ' Each folder is deleted independently. A failure on the first is reported and the second
        ' is still attempted.
        Dim DI1 As New System.IO.DirectoryInfo(SoftwareSettingsPath)
        If DI1.Exists Then
            Try
                My.Computer.FileSystem.DeleteDirectory(SoftwareSettingsPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                MsgBox("Failed to remove settings folder" + vbCrLf + ex.Message.ToString + vbCrLf + SoftwareSettingsPath, MsgBoxStyle.Exclamation, "Gmail Desktop Notifier")
            End Try
        End If
        Dim DI2 As New System.IO.DirectoryInfo(SoftwarePFfolder)
        If DI2.Exists Then
            Try
                My.Computer.FileSystem.DeleteDirectory(SoftwarePFfolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                MsgBox("Failed to remove program files folder" + vbCrLf + ex.Message.ToString + vbCrLf + SoftwarePFfolder, MsgBoxStyle.Exclamation, "Gmail Desktop Notifier")
            End Try
        End If
        MsgBox("Gmail Desktop Notifier has been removed from your computer.", MsgBoxStyle.Information, "Gmail Desktop Notifier")
        System.Diagnostics.Process.Start("http://notifier.example?mode=uninstall")
    End Sub
    Private Sub hiddenUpdateCheck()
        LaunchedFromMajor = My.Application.CommandLineArgs.Item(1)
        LaunchedFromMinor = My.Application.CommandLineArgs.Item(2)
        ' The result is preset to "ERROR" after the timestamp is saved. Every early End below
        ' therefore leaves "ERROR" as the stored outcome.
        saveS("RECENT-UPDATE-CHECK", getUnixTime(Date.UtcNow), LaunchedFromMajor)
        saveS("RECENT-UPDATE-CHECK-RESULT", "ERROR", LaunchedFromMajor)
        ' A stale index is removed so the existence check after the download reflects only this
        ' download.
        If CheckFile(System.IO.Path.GetTempPath + "index.txt") Then Kill(System.IO.Path.GetTempPath + "index.txt")
        Dim ww As New System.Net.WebClient()
        Try
            ww.DownloadFile(New Uri("http://notifier.example/gmailnotif/\index.txt"), System.IO.Path.GetTempPath + "index.txt")
        Catch ex As Exception
            End
        End Try
        If CheckFile(System.IO.Path.GetTempPath + "index.txt") = False Then End
        Dim objREADER As New System.IO.StreamReader(System.IO.Path.GetTempPath + "index.txt")
        Dim hint As String
        Dim newVersion As String
        Dim newReleaseDate As String
        Try
            hint = objREADER.ReadLine
            ' The first line must be "version|release text". Without a "|" the index (1) throws
            ' and the catch ends the process.
            newVersion = Split(hint, "|")(0)
            newReleaseDate = Split(hint, "|")(1)
        Catch ex As Exception
            End
        End Try
        objREADER.Close()
        ' Any difference triggers the prompt, not only a higher version. Major "3" and minor "2"
        ' compare as "3.2", so an index line starting "3.1|" also offers an update.
        If newVersion <> LaunchedFromMajor + "." + LaunchedFromMinor Then
            If MsgBox("Updated version " + newVersion + " of Gmail Desktop Notifier released " + newReleaseDate + " is available online. Would you like to download and install it now?", MsgBoxStyle.Information + MsgBoxStyle.YesNo) = MsgBoxResult.No Then End
            ' The executable itself is restarted with updates_daemon and the same version numbers.
            ' Loader_Load in that process shows the Updates form.
            System.Diagnostics.Process.Start(Application.ExecutablePath, "updates_daemon " + LaunchedFromMajor + " " + LaunchedFromMinor)
            saveS("RECENT-UPDATE-CHECK-RESULT", "UPDATES FOUND", LaunchedFromMajor)
            End
        Else
            saveS("RECENT-UPDATE-CHECK-RESULT", "UP TO DATE", LaunchedFromMajor)
            End
        End If
    End Sub
    Private Sub createInstallationDaemon()
        Randomize()
        ' Int(Rnd() * 99999) lies in 0..99998, so a draw of 0.5 gives "i_gmailnotif49999.exe".
        ' File.Copy without overwrite throws if that name already exists in temp.
        Dim tempExeName As String = "i_gmailnotif" + Int(Rnd() * 99999).ToString + ".exe"
        IO.File.Copy(Application.ExecutablePath, IO.Path.GetTempPath + tempExeName)
        System.Diagnostics.Process.Start(IO.Path.GetTempPath + tempExeName, "installation_daemon")
        End
    End Sub
    Private Sub installationDaemon()
        Installer.Show()
        Me.Dispose()
    End Sub
    Private Sub createUninstalldaemon()
        Randomize()
        Dim tempExeName As String = "r_gmailnotif" + Int(Rnd() * 99999).ToString + ".exe"
        ' The working directory is moved out of the program folder before the temp copy starts.
        ChDir(System.IO.Path.GetTempPath)
        IO.File.Copy(Application.ExecutablePath, IO.Path.GetTempPath + tempExeName)
        ' uninstallProcedure in the copy reads arguments 1 and 2. The text from
        ' GetVersionFromWhichWeReRunning must therefore split into two arguments.
        System.Diagnostics.Process.Start(IO.Path.GetTempPath + tempExeName, "uninstall_daemon " + GetVersionFromWhichWeReRunning)
        End
    End Sub
    Private Sub createUpdatesDaemon()
        Randomize()
        Dim tempExeName As String = "u_gmailnotif" + Int(Rnd() * 99999).ToString + ".exe"
        IO.File.Copy(Application.ExecutablePath, IO.Path.GetTempPath + tempExeName)
        ' "updates" and "updatesh" map to the visible and hidden daemon modes respectively.
        If My.Application.CommandLineArgs.Item(0) = "updates" Then
            System.Diagnostics.Process.Start(IO.Path.GetTempPath + tempExeName, "updates_daemon " + GetVersionFromWhichWeReRunning)
        End If
        If My.Application.CommandLineArgs.Item(0) = "updatesh" Then
            System.Diagnostics.Process.Start(IO.Path.GetTempPath + tempExeName, "updates_daemonh " + GetVersionFromWhichWeReRunning)
        End If
        End
    End Sub
    Private Sub Loader_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With no arguments, the installer path is taken.
        If My.Application.CommandLineArgs.Count = 0 Then : createInstallationDaemon()
        Else
            ' The checks are separate Ifs, not ElseIf. Most branches end the process or dispose
            ' the form, and an unmatched first argument runs nothing.
            If My.Application.CommandLineArgs.Item(0) = "installation_daemon" Then : installationDaemon()
            End If
            If My.Application.CommandLineArgs.Item(0) = "uninstall" Then : createUninstalldaemon()
            End If
            If My.Application.CommandLineArgs.Item(0) = "uninstall_daemon" Then
                ' The uninstall daemon also runs from the temp folder. Its working directory is
                ' therefore not inside either folder that uninstallProcedure deletes.
                ChDir(System.IO.Path.GetTempPath)
                uninstallProcedure()
                End
            End If
            If My.Application.CommandLineArgs.Item(0) = "updates" Or My.Application.CommandLineArgs.Item(0) = "updatesh" Then : createUpdatesDaemon()
            End If
            If My.Application.CommandLineArgs.Item(0) = "updates_daemon" Then : Updates.Show() : Me.Dispose()
            End If
            If My.Application.CommandLineArgs.Item(0) = "updates_daemonh" Then : hiddenUpdateCheck()
            End If
            If My.Application.CommandLineArgs.Item(0) = "cc" Then : currentCondition()
            End If
        End If
    End Sub

End Class
