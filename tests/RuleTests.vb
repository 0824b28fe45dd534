' The rules, branches and error paths that the jobs rest on.
Public Class RuleTests

    <Fact>
    Public Sub AnIndexEntryLeadingOutsideTheProgramFolderIsRefused()
        ' Release 6.6 lists one file whose folder climbs two levels up. Neither the install path
        ' nor the update path may write it anywhere under the home folder.
        User.Publish("6.6", User.Record("..\..", "escaped.txt", ""))
        Try
            Using u As New User
                u.Start("installation_daemon")
                User.FindWindow("^Click button below")
                User.Click("^Install$")
                User.Dismiss("^belvetor$", "^OK$")
                ' The arguments give an installed 6.5, so 6.6 is offered as an update.
                u.Start("updates_daemon 6 5")
                User.FindWindow("^Updates available")
                User.Click("^Update$")
                User.Dismiss("^belvetor$", "^OK$")
                Assert.Empty(Directory.GetFiles(u.Home, "escaped.txt", SearchOption.AllDirectories))
            End Using
        Finally
            ' Withdraw runs in Finally so that a failed assertion does not leave 6.6 published for
            ' other tests.
            User.Withdraw("6.6")
        End Try
    End Sub

    <Fact>
    Public Sub AFailedOrCancelledDownloadLeavesTheInstalledVersion()
        ' 4.10 keeps twenty files as they are, changes the notifier and lists a file the server lacks.
        Dim records As String = ""
        For i As Integer = 1 To 20
            records &= User.Record("", "kept" & i & ".txt", "kept")
        Next
        ' Only the notifier is put on the server. missing.txt stays absent so that the later full
        ' update fails on it.
        User.Publish("4.10", records & User.Record("", "brivaliagmailnotifier.exe", "notifier 4.10") & User.Record("data", "missing.txt", "missing"))
        Directory.CreateDirectory(Path.Combine(User.Server, "4.10"))
        File.WriteAllText(Path.Combine(User.Server, "4.10/brivaliagmailnotifier.exe"), "notifier 4.10")
        Try
            Using u As New User
                u.Install(1)
                Dim pf As String = u.ProgramFolder("4")
                For i As Integer = 1 To 20
                    ' The kept files match the record's content, so the update passes over them
                    ' without downloading.
                    File.WriteAllText(Path.Combine(pf, "kept" & i & ".txt"), "kept")
                Next
                ' Cancel while the kept files are passed over, a tick each.
                u.Start("updates", u.CopyExeTo(pf))
                User.FindWindow("^Updates available")
                User.Click("^Update$")
                User.FindWindow("^Updating files")
                User.Click("^Cancel$")
                ' The pause lets a cancelled update finish whatever was in flight before the
                ' notifier is compared with the 4.0 bytes.
                Threading.Thread.Sleep(4000)
                Assert.Equal(File.ReadAllBytes(Path.Combine(User.Server, "4.0/brivaliagmailnotifier.exe")), File.ReadAllBytes(Path.Combine(pf, "brivaliagmailnotifier.exe")))
                User.Dismiss("online update$", "^Close$")
                ' A file the server lacks: Updates and Setup stop and say so.
                u.Start("updates", Path.Combine(pf, "belvetor.exe"))
                User.FindWindow("^Updates available")
                User.Click("^Update$")
                User.Dismiss("^Gmail Desktop Notifier$", "^OK$")
                u.Start("installation_daemon")
                User.FindWindow("^Click button below")
                User.Click("^Install$")
                User.Dismiss("^Gmail Desktop Notifier$", "^OK$")
                ' Neither failed path may advance minor.txt or record UPDATED OK.
                Assert.Equal("0", File.ReadAllText(Path.Combine(pf, "minor.txt")).Trim())
                Assert.DoesNotContain("UPDATED OK", u.Settings("4"))
            End Using
        Finally
            User.Withdraw("4.10")
        End Try
    End Sub

    <Fact>
    Public Sub ReleaseRecordRefusesAnInstalledFolderAndAnEmptyVersion()
        Using u As New User
            Dim installed As String = Path.Combine(u.Home, "installed")
            Dim exe As String = u.CopyExeTo(installed)
            File.WriteAllText(Path.Combine(installed, "major.txt"), "3")
            ' A folder holding major.txt counts as an installed copy, so cc refuses it with a
            ' message and exits.
            Dim refused As Process = u.Start("cc", exe)
            User.Dismiss("^belvetor$", "^OK$")
            Assert.True(refused.WaitForExit(20000))
            Dim cc As Process = u.Start("cc", u.CopyExeTo(Path.Combine(u.Home, "release")))
            u.Answer("^What is the MAJOR version\?$", "5")
            ' An empty minor answer must abort with a message and leave nothing on the desktop.
            u.Answer("^What is the MINOR version\?$", "")
            User.Dismiss("^belvetor$", "^OK$")
            Assert.True(cc.WaitForExit(20000))
            Assert.Empty(Directory.GetFiles(u.Desktop))
        End Using
    End Sub

    <Fact>
    Public Sub UpdatesSaysUpToDateAndOffersSetupForAnotherMajor()
        Using u As New User
            ' 4 0 matches the newest release. 3 1 belongs to another major, so Update asks whether
            ' to run Setup, which starts from a temporary copy.
            u.Start("updates_daemon 4 0")
            User.FindWindow("^Application is up to date\.$")
            User.Dismiss("online update$", "^Close$")
            u.Start("updates_daemon 3 1")
            User.FindWindow("^Updates available")
            User.Click("^Update$")
            User.Dismiss("^Gmail Desktop Notifier$", "^Yes$")
            User.FindWindow("^Setup$")
            Assert.Single(Directory.GetFiles(u.Temp, "i_gmailnotif*.exe"))
            ' Minors compare as numbers: 4.10 is newer than 4.9.
            User.Publish("4.10", "")
            Try
                u.Start("updates_daemon 4 9")
                User.FindWindow("^Updates available")
            Finally
                User.Withdraw("4.10")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub StopEndsTheRunningNotifierAndRestartStartsItWithWstartup()
        ' A unique folder keeps parallel runs from colliding.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "belvetor-services-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "running"))
        Directory.CreateDirectory(Path.Combine(folder, "installed"))
        ' Copies of native programs, since a Mono-run program's main module is Mono itself.
        File.Copy("/bin/sleep", Path.Combine(folder, "running/brivaliagmailnotifier.exe"))
        ' The installed copy is touch, so starting it with wstartup creates a file of that name in
        ' the working directory, which the test waits for.
        File.Copy("/bin/touch", Path.Combine(folder, "installed/brivaliagmailnotifier.exe"))
        Dim notifier As Process = Process.Start(Path.Combine(folder, "running/brivaliagmailnotifier.exe"), "60")
        Dim before As String = Environment.CurrentDirectory
        Try
            stopRunningServices()
            ' stopRunningServices must end the sleep copy by its main module name and set the flag
            ' that restartRunningServices reads.
            Assert.True(notifier.WaitForExit(5000))
            Assert.True(SoftwareWasShutDownDuringInstallation)
            CommonProcedures.SoftwarePFfolder = Path.Combine(folder, "installed")
            ' The working directory is changed so that touch writes inside the test folder.
            ' Finally restores it and kills the sleep copy if it survived.
            Environment.CurrentDirectory = folder
            restartRunningServices()
            User.WaitFor(Function() File.Exists(Path.Combine(folder, "wstartup")), "the notifier to start with wstartup")
        Finally
            Environment.CurrentDirectory = before
            If Not notifier.HasExited Then notifier.Kill()
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
