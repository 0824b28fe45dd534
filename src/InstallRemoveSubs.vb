''' <summary>
''' Handles the per-user install footprint of one major/minor version of the notifier program, and
''' holds module-level state in the public fields. stopRunningServices kills the running notifier
''' executable and records that it did so in SoftwareWasShutDownDuringInstallation.
''' restartRunningServices reads that flag, so it relaunches the executable only if an earlier stop
''' in the same process killed it. uninstallRegistry adds or deletes the per-user Uninstall registry
''' entry, and shortcutsCore creates or deletes the Start menu, desktop and Startup links. getS and
''' saveS read and write one value in the SETTINGS section of a per-version settings.ini under the
''' roaming AppData folder.
''' </summary>
Module InstallRemoveSubs
    ''' <summary>
    ''' Each of these arrays is declared with a single element at index 0.
    ''' </summary>
    Public FileFolders(0) As String
    Public FileNames(0) As String
    Public FileSizes(0) As String
    Public FileMD5s(0) As String
    Public FileChanged(0) As Boolean
    Public SoftwareMajorToBeInstalled As String
    Public SoftwareMinorToBeInstalled As String
    ''' <summary>
    ''' Reset to False at the start of each stopRunningServices call and set to True only after a
    ''' successful Kill.
    ''' </summary>
    Public SoftwareWasShutDownDuringInstallation As Boolean

    Public ArrayID As Integer
    Public DownloadInProgress As Boolean
    Public CurrentDownloadedFileInArray As Integer
    Public TotalSize2download As Long
    Public DownloadedSoFar As Long

    ''' <summary>
    ''' The process is stopped first, then the registry entry and shortcuts are removed, so the flag
    ''' is already set when installHelper runs later.
    ''' </summary>
    Public Sub uninstallHelper(ByVal SMAJ As String, ByVal SMIN As String)
        stopRunningServices()
        uninstallRegistry(False, SMAJ, SMIN)
        shortcutsCore(False, SMAJ, SMIN)

    End Sub
    ''' <summary>
    ''' Removing shortcuts before creating them means links left by an earlier install of the same
    ''' major version are replaced rather than duplicated.
    ''' </summary>
    Public Sub installHelper(ByVal SMAJ As String, ByVal SMIN As String)
        restartRunningServices()
        uninstallRegistry(True, SMAJ, SMIN)
        shortcutsCore(False, SMAJ, SMIN)
        shortcutsCore(True, SMAJ, SMIN)
    End Sub
    ''' <summary>
    ''' Any exception from the INI read, such as a missing folder, yields an empty string, the same
    ''' value passed as the read's default.
    ''' </summary>
    Public Function getS(ByVal settingValue As String, ByVal SoftVersion As String) As String
        Dim str1 As String
        Try
            str1 = CommonProcedures.ReadINI("SETTINGS", settingValue, System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\gmailnotif" & SoftVersion & "\settings.ini", "")
        Catch ex1 As Exception
            str1 = ""
        End Try
        getS = str1
    End Function
    ''' <summary>
    ''' Write failures are swallowed, so the caller gets no signal that the value was not saved.
    ''' </summary>
    Public Sub saveS(ByVal settingValue As String, ByVal settingData As String, ByVal SoftVersion As String)
        Try
            CommonProcedures.WriteINI("SETTINGS", settingValue, settingData, System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\gmailnotif" & SoftVersion & "\settings.ini")
        Catch ex1 As Exception
        End Try
    End Sub
    Public Sub shortcutsCore(ByVal TrueToCreate As Boolean, ByVal SMAJ As String, ByVal SMIN As String)
        Dim dirss As System.IO.DirectoryInfo
        ' The folder name uses only the major version, so every minor release of one major version
        ' shares a single Start menu folder.
        Dim DSC As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Programs) & "\Gmail Desktop Notifier " & SMAJ
        If TrueToCreate Then
            dirss = New System.IO.DirectoryInfo(DSC)
            If dirss.Exists = False Then
                MkDir(DSC)
            End If
            CommonProcedures.createShortcut(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\Gmail Desktop Notifier " & SMAJ & ".lnk", CommonProcedures.SoftwarePFfolder, "brivaliagmailnotifier.exe", "")
            CommonProcedures.createShortcut(DSC & "\Gmail Desktop Notifier " & SMAJ & "." & SMIN & ".lnk", CommonProcedures.SoftwarePFfolder, "brivaliagmailnotifier.exe", "")
            CommonProcedures.createShortcut(DSC & "\Check for updates.lnk", CommonProcedures.SoftwarePFfolder, "belvetor.exe", "updates")
            CommonProcedures.createWebLink(DSC & "\Gmail Desktop Notifier web site.url", "http://brivalia.com")
            ' The Startup link passes "wstartup", the same argument restartRunningServices uses
            ' when it relaunches the program.
            CommonProcedures.createShortcut(System.Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\gmailnotif" & SMAJ & ".lnk", CommonProcedures.SoftwarePFfolder, "brivaliagmailnotifier.exe", "wstartup")
        Else
            dirss = New System.IO.DirectoryInfo(DSC)
            If dirss.Exists Then
                Try
                    ' Deleting the whole folder also removes any files a user added to it. A
                    ' failure is shown in a message box, and the desktop and Startup links are
                    ' still processed.
                    My.Computer.FileSystem.DeleteDirectory(DSC, FileIO.DeleteDirectoryOption.DeleteAllContents)
                Catch ex1 As Exception
                    MsgBox(ex1.Message.ToString, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Gmail Desktop Notifier")
                End Try

            End If
            ' Kill raises an error when no file matches, so each link is checked for existence
            ' before it is deleted.
            If CommonProcedures.CheckFile(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\Gmail Desktop Notifier " & SMAJ & ".lnk") Then
                Kill(System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\Gmail Desktop Notifier " & SMAJ & ".lnk")
            End If
            If CommonProcedures.CheckFile(System.Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\gmailnotif" & SMAJ & ".lnk") Then
                Kill(System.Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\gmailnotif" & SMAJ & ".lnk")
            End If
        End If
    End Sub
    Public Sub uninstallRegistry(ByVal TrueToAdd As Boolean, ByVal SMAJ As String, ByVal SMIN As String)
        Dim registryKey1, registryKey2 As Microsoft.Win32.RegistryKey
        If TrueToAdd Then
            ' Builds InstallDate as year, month and day with zero-padded month and day. For
            ' example, month 3 and day 7 become "03" and "07".
            Dim year1 As String = System.DateTime.Now.Year.ToString
            Dim month1 As String = System.DateTime.Now.Month.ToString
            Dim day1 As String = System.DateTime.Now.Day.ToString
            If System.DateTime.Now.Month < 10 Then
                month1 = "0" & month1
            End If
            If System.DateTime.Now.Day < 10 Then
                day1 = "0" & day1
            End If
            Dim fsize1 As Long = 0
            ' The combined size of both folders is divided by 1024 and truncated by Int. For
            ' example, 5,000,000 gives 4882.
            fsize1 = CommonProcedures.getFolderSize(CommonProcedures.SoftwarePFfolder) + CommonProcedures.getFolderSize(CommonProcedures.SoftwareSettingsPath)
            fsize1 = Int(fsize1 / 1024)
            Try
                ' CreateSubKey opens the key if it already exists, so reinstalling the same major
                ' version overwrites the values instead of failing.
                registryKey1 = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall")
                registryKey2 = registryKey1.CreateSubKey("gmailnotif" & SMAJ)
                registryKey2.SetValue("DisplayIcon", CommonProcedures.SoftwarePFfolder & "\brivaliagmailnotifier.exe")
                registryKey2.SetValue("DisplayName", "Gmail Desktop Notifier")
                registryKey2.SetValue("DisplayVersion", SMAJ & "." & SMIN)
                registryKey2.SetValue("InstallDate", year1 & month1 & day1)
                registryKey2.SetValue("InstallLocation", CommonProcedures.SoftwarePFfolder)
                registryKey2.SetValue("Publisher", "Brivalia GmbH")
                ' Quoting the path keeps it intact when it contains spaces, and the "uninstall"
                ' argument is passed to the helper executable.
                registryKey2.SetValue("UninstallString", Chr(34) & CommonProcedures.SoftwarePFfolder & "\belvetor.exe" & Chr(34) & " uninstall")
                registryKey2.SetValue("Version", SMAJ & "." & SMIN)
                registryKey2.SetValue("EstimatedSize", fsize1, Microsoft.Win32.RegistryValueKind.DWord)
                registryKey2.SetValue("NoModify", 1, Microsoft.Win32.RegistryValueKind.DWord)
                registryKey2.SetValue("NoRepair", 1, Microsoft.Win32.RegistryValueKind.DWord)
                registryKey2.SetValue("URLInfoAbout", "http://brivalia.com")
                registryKey2.SetValue("URLUpdateInfo", "http://brivalia.com")
            Catch ex1 As Exception
                MsgBox(ex1.Message.ToString, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Gmail Desktop Notifier")
            Finally
                ' Both keys are closed even when a SetValue call fails partway through.
                If registryKey2 IsNot Nothing Then registryKey2.Close()
                If registryKey1 IsNot Nothing Then registryKey1.Close()
            End Try
        Else
            Try
                registryKey1 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall", True)
                ' DeleteSubKey throws when the key is absent. If OpenSubKey returns Nothing, the
                ' call raises an exception instead. Either case ends in the message box.
                registryKey1.DeleteSubKey("gmailnotif" & SMAJ)
            Catch ex1 As Exception
                MsgBox(ex1.Message.ToString, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Gmail Desktop Notifier")
            Finally
                If registryKey1 IsNot Nothing Then registryKey1.Close()
            End Try
        End If
    End Sub
    Public Sub stopRunningServices()
        SoftwareWasShutDownDuringInstallation = False
        Dim processes() As Process = Diagnostics.Process.GetProcesses
        Dim moduleName1 As String
        moduleName1 = ""
        Dim proc As System.Diagnostics.Process
        For Each proc In processes
            Try
                ' MainModule throws for processes the caller may not inspect. Those processes get
                ' an empty name and are skipped.
                moduleName1 = proc.MainModule.ModuleName.ToUpper
            Catch ex1 As Exception
                moduleName1 = ""
            End Try

            If Len(moduleName1) > 0 Then
                Try
                    ' The comparison is case-insensitive because both sides are uppercased. Kill
                    ' failures are ignored, and the flag is set only after a kill succeeds.
                    If proc.MainModule.ModuleName.ToUpper = UCase("brivaliagmailnotifier.exe") Then
                        proc.Kill()
                        SoftwareWasShutDownDuringInstallation = True
                    End If
                Catch ex1 As Exception
                End Try

            End If
        Next
    End Sub
    Public Sub restartRunningServices()
        If SoftwareWasShutDownDuringInstallation Then
            ' Relaunches with "wstartup", so the program starts the same way as from the Startup
            ' link.
            Process.Start(CommonProcedures.SoftwarePFfolder & "\brivaliagmailnotifier.exe", "wstartup")
        End If
    End Sub
End Module
