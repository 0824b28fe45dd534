' A user of this machine with a home and a temp folder of its own, who runs belvetor.exe through
' stubs/run and answers its windows in Xvfb with xdotool.
Public Class User
    Implements IDisposable

    ''' <summary>
    ''' Repo climbs four folders up from the test binary's folder, and Server and Start both build
    ''' on it, so these paths hold only while the build output stays that deep.
    ''' </summary>
    Public Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Public Shared ReadOnly Built As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "belvetor.exe")
    Public Shared ReadOnly Server As String = Path.Combine(Repo, "stubs/server/gmailnotif")
    ''' <summary>
    ''' Each instance gets its own home under the system temp folder, named with a GUID in "N" form
    ''' (32 hex digits, no dashes), so users never share config, registry or temp files.
    ''' </summary>
    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "belvetor-user-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Temp As String = Path.Combine(Home, "tmp")
    Public ReadOnly Desktop As String = Path.Combine(Home, "Desktop")
    ''' <summary>
    ''' Every process launched through Start is kept here so Dispose can kill the ones still
    ''' running.
    ''' </summary>
    Private ReadOnly started As New List(Of Process)

    Public Sub New()
        ' Creating Temp also creates Home, since CreateDirectory makes every missing parent;
        ' Desktop is not created here.
        Directory.CreateDirectory(Temp)
    End Sub

    Public Function ProgramFolder(ByVal major As String) As String
        ' For major "3" this gives Home/.config/gmailnotif3_program_files.
        Return Path.Combine(Home, ".config/gmailnotif" & major & "_program_files")
    End Function

    Public Function Settings(ByVal major As String) As String
        Dim ini As String = Path.Combine(Home, ".config/gmailnotif" & major & "/settings.ini")
        ' Gives an empty string rather than throwing when no settings file has been written yet.
        Return If(File.Exists(ini), File.ReadAllText(ini), "")
    End Function

    Public Function UninstallKey(ByVal major As String) As String
        Return Path.Combine(Home, ".mono/registry/CurrentUser/software/microsoft/windows/currentversion/uninstall/gmailnotif" & major)
    End Function

    Public Function BrowserLog() As String
        Dim log As String = Path.Combine(Temp, "belvetor-browser.log")
        ' Same empty-on-missing rule as Settings; the log sits in this user's Temp, which Start
        ' hands to the program as TMPDIR.
        Return If(File.Exists(log), File.ReadAllText(log), "")
    End Function

    Public Function CopyExeTo(ByVal folder As String) As String
        Directory.CreateDirectory(folder)
        ' Any earlier copy is overwritten; the returned path can be passed to Start as exe.
        File.Copy(Built, Path.Combine(folder, "belvetor.exe"), True)
        Return Path.Combine(folder, "belvetor.exe")
    End Function

    ''' <summary>Lists a release on the server above the others, with these index records.</summary>
    Public Shared Sub Publish(ByVal version As String, ByVal records As String)
        ' The new line is prepended and carries a fixed date; publishing a version twice adds two
        ' lines, and Withdraw removes both.
        File.WriteAllText(Path.Combine(Server, "index.txt"), version & "|2026-12-01" & vbLf & File.ReadAllText(Path.Combine(Server, "index.txt")))
        File.WriteAllText(Path.Combine(Server, "index" & version & ".txt"), records)
    End Sub

    Public Shared Sub Withdraw(ByVal version As String)
        ' The bar must directly follow the version, so withdrawing "3.1" keeps a line starting
        ' "3.10|".
        File.WriteAllLines(Path.Combine(Server, "index.txt"), File.ReadAllLines(Path.Combine(Server, "index.txt")).Where(Function(l) Not l.StartsWith(version & "|")))
        File.Delete(Path.Combine(Server, "index" & version & ".txt"))
        ' Existence is checked first because Directory.Delete throws on a missing folder.
        If Directory.Exists(Path.Combine(Server, version)) Then Directory.Delete(Path.Combine(Server, version), True)
    End Sub

    ''' <summary>One record of a release index: folder, name, size and MD5 of these contents.</summary>
    Public Shared Function Record(ByVal folder As String, ByVal name As String, ByVal contents As String) As String
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            ' Hashes the ASCII bytes of contents and writes the MD5 as lowercase hex without
            ' dashes.
            Dim hash As String = BitConverter.ToString(md5.ComputeHash(Text.Encoding.ASCII.GetBytes(contents))).Replace("-", "").ToLower()
            ' Layout is 46 '#' characters, then folder, name, length in characters and hash, each
            ' ended by LF; contents "abc" gives size 3.
            Return New String("#"c, 46) & vbLf & folder & vbLf & name & vbLf & contents.Length & vbLf & hash & vbLf
        End Using
    End Function

    ''' <summary>Runs stubs/run with these arguments, from the folder of exe.</summary>
    Public Function Start(ByVal args As String, Optional ByVal exe As String = Nothing) As Process
        exe = If(exe, Built)
        ' The working directory is the exe's own folder, so a copy made by CopyExeTo runs from
        ' where it was copied.
        Dim psi As New ProcessStartInfo(Path.Combine(Repo, "stubs/run"), args) With {.UseShellExecute = False, .WorkingDirectory = Path.GetDirectoryName(exe)}
        ' HOME and TMPDIR send the program's config, Mono registry and temp files into this user's
        ' folders, and BELVETOR_EXE passes the exe path to stubs/run.
        psi.EnvironmentVariables("HOME") = Home
        psi.EnvironmentVariables("TMPDIR") = Temp
        psi.EnvironmentVariables("BELVETOR_EXE") = exe
        Dim p As Process = Process.Start(psi)
        started.Add(p)
        Return p
    End Function

    ''' <summary>Installs from the Setup window the version that stands downs lines below the newest, then closes it.</summary>
    Public Sub Install(ByVal downs As Integer)
        Dim setup As Process = Start("installation_daemon")
        FindWindow("^Click button below")
        ' Setup must have focus so the Down keys sent next reach its list.
        Focus("^Setup$")
        ' downs 0 sends "key " with no keys and keeps the newest selected; downs 2 sends "key Down
        ' Down".
        Xdo("key " & String.Join(" ", Enumerable.Repeat("Down", downs)))
        Click("^Install$")
        FindWindow("^Installation complete\.$")
        Click("^Close$")
        ' Setup must exit within 20 seconds of Close, or the test fails.
        Assert.True(setup.WaitForExit(20000))
    End Sub

    ''' <summary>Types an answer into the input box that asks this question.</summary>
    Public Sub Answer(ByVal question As String, ByVal text As String)
        FindWindow(question)
        Focus("^Gmail Desktop Notifier$")
        ' An empty answer skips typing and only presses OK.
        If text <> "" Then Xdo("type " & text)
        Dismiss("^Gmail Desktop Notifier$", "^OK$")
    End Sub

    ''' <summary>Presses a button of the dialog with this title and waits until the dialog has gone.</summary>
    Public Shared Sub Dismiss(ByVal title As String, ByVal button As String)
        ' Keeping this window id makes the wait below pass only when this exact window is gone,
        ' even if another with the same title remains.
        Dim dialog As String = FindWindow(title)
        Click(button)
        WaitFor(Function() Not Xdo("search --name """ & title & """").Split(ControlChars.Lf).Contains(dialog), "the dialog to close")
    End Sub

    Public Shared Function Xdo(ByVal args As String) As String
        Dim psi As New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Public Shared Function FindWindow(ByVal pattern As String) As String
        Dim found As String = ""
        WaitFor(Function()
                    found = Xdo("search --name """ & pattern & """").Trim()
                    Return found <> ""
                End Function, "a window " & pattern)
        ' When several windows match, the first id xdotool lists is used.
        Return found.Split(ControlChars.Lf)(0)
    End Function

    Public Shared Sub Click(ByVal pattern As String)
        ' Clicks the left button 5 pixels in from the found window's top-left corner.
        Xdo("mousemove --window " & FindWindow(pattern) & " 5 5 click 1")
    End Sub

    Public Shared Sub Focus(ByVal pattern As String)
        Xdo("windowfocus --sync " & FindWindow(pattern))
    End Sub

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String)
        Dim deadline As Date = Date.Now.AddSeconds(30)
        ' The condition is checked once before any sleep, then every 200 ms; after 30 seconds it
        ' is tried once more before the timeout is thrown.
        Do Until condition()
            If Date.Now > deadline Then Throw New TimeoutException("waited in vain for " & what)
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In started
            If Not p.HasExited Then p.Kill()
        Next
        ' pkill -f matches whole command lines, so any process whose arguments mention this user's
        ' Home is ended too.
        Process.Start("pkill", "-f " & Home).WaitForExit()
        ' Waits until no Setup, OK, Yes or online-update window is left, so a following test
        ' cannot find this one's windows.
        WaitFor(Function() Xdo("search --name ""^(Setup|OK|Yes|.* online update)$""").Trim() = "", "the windows to close")
        ' The home is deleted only after its processes are gone, so nothing still writes into it.
        Directory.Delete(Home, True)
        ' Mono has no start-menu or startup folder: those shortcuts land at the root.
        For Each leftover As String In Directory.GetDirectories("/", "Gmail Desktop Notifier *")
            Directory.Delete(leftover, True)
        Next
        For Each leftover As String In Directory.GetFiles("/", "gmailnotif*.lnk")
            File.Delete(leftover)
        Next
    End Sub
End Class
