' One test a job, each run as a user runs it.
Public Class JobTests

    <Fact>
    Public Sub SetupStartRerunsFromTheTempFolderAndListsTheVersions()
        Using u As New User
            u.Start("")
            User.FindWindow("^Setup$")
            User.FindWindow("^Click button below to begin installation\.$")
            ' Exactly one i_gmailnotif copy must be left in the temporary folder, the copy that
            ' setup runs from.
            Assert.Single(Directory.GetFiles(u.Temp, "i_gmailnotif*.exe"))
        End Using
    End Sub

    <Fact>
    Public Sub InstallFetchesTheReleaseAndRegistersIt()
        Using u As New User
            u.Install(2)
            ' The program folder for major 3 must hold byte-identical copies of the server's 3.0
            ' files, including the one in a subfolder.
            Dim pf As String = u.ProgramFolder("3")
            For Each name As String In {"brivaliagmailnotifier.exe", "readme.txt", "data/sounds.txt"}
                Assert.Equal(File.ReadAllBytes(Path.Combine(User.Server, "3.0", name)), File.ReadAllBytes(Path.Combine(pf, name)))
            Next
            ' GetVersionFromWhichWeReRunning reads these two files back, so they must hold 3 and
            ' 0.
            Assert.Equal("3", File.ReadAllText(Path.Combine(pf, "major.txt")).Trim())
            Assert.Equal("0", File.ReadAllText(Path.Combine(pf, "minor.txt")).Trim())
            ' The registry key is read as a values.xml file, so the quote before " uninstall"
            ' appears escaped as &quot;.
            Dim key As String = File.ReadAllText(Path.Combine(u.UninstallKey("3"), "values.xml"))
            Assert.Matches("DisplayVersion""\s*type=""string"">3\.0<", key)
            Assert.Contains("belvetor.exe&quot; uninstall<", key)
            Assert.Contains("EstimatedSize", key)
            Assert.True(File.Exists(Path.Combine(u.Desktop, "Gmail Desktop Notifier 3.lnk")))
            ' Shortcuts are read as text because the WScript.Shell stub saves them as key=value
            ' lines.
            Assert.Contains("Arguments=updates", File.ReadAllText("/Gmail Desktop Notifier 3/Check for updates.lnk"))
            Assert.Contains("URL=http://brivalia.com", File.ReadAllText("/Gmail Desktop Notifier 3/Gmail Desktop Notifier web site.url"))
            Assert.True(File.Exists("/Gmail Desktop Notifier 3/Gmail Desktop Notifier 3.0.lnk"))
            ' The startup shortcut must carry the same wstartup argument that
            ' restartRunningServices passes.
            Assert.Contains("Arguments=wstartup", File.ReadAllText("/gmailnotif3.lnk"))
            Assert.Matches("INSTALLATION-COMPLETED-OK=\d+", u.Settings("3"))
            Assert.Contains("http://notifier.example?mode=afterinstall", u.BrowserLog())
        End Using
    End Sub

    <Fact>
    Public Sub UninstallRemovesWhatTheInstallLeft()
        Using u As New User
            u.Install(2)
            ' The uninstall runs from the copy inside the installed folder. Yes confirms it, and
            ' OK closes the last message before the uninstall page opens.
            u.Start("uninstall", u.CopyExeTo(u.ProgramFolder("3")))
            User.Dismiss("^Gmail Desktop Notifier$", "^Yes$")
            User.Dismiss("^Gmail Desktop Notifier$", "^OK$")
            User.WaitFor(Function() u.BrowserLog().Contains("http://notifier.example?mode=uninstall"), "the uninstall page")
            Assert.False(Directory.Exists(u.ProgramFolder("3")))
            ' The settings folder is looked for under .config, where ApplicationData resolves for
            ' this user.
            Assert.False(Directory.Exists(Path.Combine(u.Home, ".config/gmailnotif3")))
            Assert.False(Directory.Exists(u.UninstallKey("3")))
            Assert.False(File.Exists(Path.Combine(u.Desktop, "Gmail Desktop Notifier 3.lnk")))
            Assert.False(Directory.Exists("/Gmail Desktop Notifier 3"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateFetchesOnlyTheFilesThatDiffer()
        Using u As New User
            u.Install(2)
            Dim pf As String = u.ProgramFolder("3")
            ' readme.txt gets an old timestamp but keeps its content, while sounds.txt gets new
            ' content. The update must therefore decide by content: readme.txt must keep its
            ' timestamp, and sounds.txt must be fetched again.
            File.SetLastWriteTime(Path.Combine(pf, "readme.txt"), New Date(2000, 1, 1))
            File.WriteAllText(Path.Combine(pf, "data/sounds.txt"), "changed here")
            u.Start("updates", u.CopyExeTo(pf))
            User.FindWindow("^Updates available")
            User.Click("^4\.0$")
            ' Down then Return moves the selection off 4.0. The checks that follow expect 3.1 to
            ' have been applied.
            User.Xdo("key Down Return")
            User.Click("^Update$")
            User.FindWindow("^Update complete\.")
            User.Dismiss("online update$", "^Close$")
            For Each name As String In {"brivaliagmailnotifier.exe", "data/sounds.txt", "data/languages.txt"}
                Assert.Equal(File.ReadAllBytes(Path.Combine(User.Server, "3.1", name)), File.ReadAllBytes(Path.Combine(pf, name)))
            Next
            Assert.Equal(New Date(2000, 1, 1), File.GetLastWriteTime(Path.Combine(pf, "readme.txt")))
            ' minor.txt and the uninstall entry's DisplayVersion must both move to the new minor.
            Assert.Equal("1", File.ReadAllText(Path.Combine(pf, "minor.txt")).Trim())
            Assert.Matches("DisplayVersion""\s*type=""string"">3\.1<", File.ReadAllText(Path.Combine(u.UninstallKey("3"), "values.xml")))
            Assert.Contains("RECENT-UPDATE-CHECK-RESULT=UPDATED OK", u.Settings("3"))
            Assert.Contains("http://notifier.example?mode=updates", u.BrowserLog())
        End Using
    End Sub

    <Fact>
    Public Sub HiddenUpdateCheckRecordsItsResult()
        Using u As New User
            For Each version As String In {"4.0", "3.0"}
                Dim major As String = version.Split("."c)(0)
                ' Two installed majors are built by hand, each with a settings folder and version
                ' files, so no install through the server is needed.
                Directory.CreateDirectory(Path.Combine(u.Home, ".config/gmailnotif" & major))
                u.CopyExeTo(u.ProgramFolder(major))
                File.WriteAllText(Path.Combine(u.ProgramFolder(major), "major.txt"), major & vbLf)
                File.WriteAllText(Path.Combine(u.ProgramFolder(major), "minor.txt"), version.Split("."c)(1) & vbLf)
            Next
            ' 4.0 must record UP TO DATE without any window. 3.0 must ask before opening its
            ' update window and record UPDATES FOUND.
            u.Start("updatesh", Path.Combine(u.ProgramFolder("4"), "belvetor.exe"))
            User.WaitFor(Function() u.Settings("4").Contains("RECENT-UPDATE-CHECK-RESULT=UP TO DATE"), "UP TO DATE")
            Assert.Matches("RECENT-UPDATE-CHECK=\d+", u.Settings("4"))
            u.Start("updatesh", Path.Combine(u.ProgramFolder("3"), "belvetor.exe"))
            User.Dismiss("^belvetor$", "^Yes$")
            User.FindWindow("^Gmail Desktop Notifier 3\.0 online update$")
            Assert.Contains("RECENT-UPDATE-CHECK-RESULT=UPDATES FOUND", u.Settings("3"))
        End Using
    End Sub

    <Fact>
    Public Sub ReleaseRecordListsEveryFileWithItsSizeAndMD5()
        Using u As New User
            Dim release As String = Path.Combine(u.Home, "release")
            ' The release mixes case in a file name and has a subfolder, so records must lowercase
            ' names and give each subfolder file its relative folder.
            Directory.CreateDirectory(Path.Combine(release, "data"))
            File.WriteAllText(Path.Combine(release, "Notifier.EXE"), "notifier")
            File.WriteAllText(Path.Combine(release, "data/sounds.txt"), "chime")
            Directory.CreateDirectory(u.Desktop)
            ' A stale gmailnotif.exe on the desktop must be replaced by the freshly built
            ' executable.
            File.WriteAllText(Path.Combine(u.Desktop, "gmailnotif.exe"), "left by an earlier release")
            Dim cc As Process = u.Start("cc", u.CopyExeTo(release))
            u.Answer("^What is the MAJOR version\?$", "5")
            u.Answer("^What is the MINOR version\?$", "2")
            User.Dismiss("^belvetor$", "^OK$")
            User.Dismiss("^belvetor$", "^OK$")
            Assert.True(cc.WaitForExit(20000))
            Dim expected As New List(Of String)
            For Each f As String In Directory.GetFiles(release, "*", SearchOption.AllDirectories)
                Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                    Dim hash As String = BitConverter.ToString(md5.ComputeHash(File.ReadAllBytes(f))).Replace("-", "").ToLower()
                    ' Each expected record is folder|name|size|md5, hashed the same way as
                    ' MD5_Hash. The folder is relative to the release and empty at its top level.
                    expected.Add(Path.GetDirectoryName(f).Substring(release.Length).TrimStart("/"c) & "|" & Path.GetFileName(f).ToLower() & "|" & New FileInfo(f).Length & "|" & hash)
                End Using
            Next
            Dim lines() As String = File.ReadAllLines(Path.Combine(u.Desktop, "index5.2.txt"))
            Dim records As New List(Of String)
            ' The record file is made of five-line groups: a 46-character # separator, then
            ' folder, name, size and hash.
            For i As Integer = 0 To lines.Length - 1 Step 5
                Assert.Equal(New String("#"c, 46), lines(i))
                records.Add(String.Join("|", lines, i + 1, 4))
            Next
            ' Both sides are sorted, so the order of files in the record does not matter.
            Assert.Equal(expected.OrderBy(Function(r) r), records.OrderBy(Function(r) r))
            Assert.Equal(File.ReadAllBytes(User.Built), File.ReadAllBytes(Path.Combine(u.Desktop, "gmailnotif.exe")))
        End Using
    End Sub

    <Fact>
    Public Sub SaveSThenGetSGivesBackTheLatestValue()
        ' The folder must exist first: WriteINI does not create folders, and saveS would swallow
        ' the resulting error.
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "gmailnotif77")
        Directory.CreateDirectory(folder)
        Try
            saveS("LANGUAGE", "EN", "77")
            saveS("SOUND", "ON", "77")
            ' Writing LANGUAGE a second time must replace the line in place, which the Single
            ' check below confirms.
            saveS("LANGUAGE", "DE", "77")
            Assert.Equal("DE", getS("LANGUAGE", "77"))
            ' Lowercase sound still finds SOUND because key matching ignores case. An absent key
            ' gives the empty default.
            Assert.Equal("ON", getS("sound", "77"))
            Assert.Equal("", getS("VOLUME", "77"))
            Assert.Single(File.ReadAllLines(Path.Combine(folder, "settings.ini")).Where(Function(l) l.StartsWith("LANGUAGE=")))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
