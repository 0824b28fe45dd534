''' <summary>
''' Shared helpers for the installer: file and folder checks, a file's MD5, Unix seconds, the
''' installed version read from text files beside the executable, a small INI reader and writer,
''' shortcut and web-link creation, folder sizing and a shell refresh. ReadINI and WriteINI both use
''' IsINIKey, so both ignore case in section headers and key names, and both treat the text after
''' the first equals sign as the value. The two public path fields are set by callers; nothing in
''' this module assigns them.
''' </summary>
Module CommonProcedures
    Public SoftwarePFfolder As String
    Public SoftwareSettingsPath As String

    Private Declare Sub SHChangeNotify Lib "shell32.dll" (ByVal wEventId As Integer, ByVal uFlags As Integer, ByVal dwItem1 As IntPtr, ByVal dwItem2 As IntPtr)

    Public Function CheckFile(ByVal FileName As String) As Boolean
        CheckFile = System.IO.File.Exists(FileName)
    End Function
    ''' <summary>
    ''' A relative name is looked up in the current folder.
    ''' </summary>
    Public Function CheckFolder(ByVal FolderName As String) As Boolean
        CheckFolder = System.IO.Directory.Exists(FolderName)
    End Function
    Public Function MD5_Hash(ByVal FileName As String) As String
        ' The file is hashed as a stream, so it is not loaded whole. The 16 digest bytes become 32
        ' lowercase hex digits once BitConverter's dashes are removed.
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create(), fs As System.IO.FileStream = System.IO.File.OpenRead(FileName)
            MD5_Hash = BitConverter.ToString(md5.ComputeHash(fs)).Replace("-", "").ToLower
        End Using
    End Function
    Public Function getUnixTime(ByVal dateUtc As Date) As Long
        ' Subtraction ignores Kind, so a local time passed in is treated as if it were UTC. Floor
        ' rounds toward negative: 90.9 seconds after the epoch gives 90, and 0.5 seconds before it
        ' gives -1.
        getUnixTime = CLng(Math.Floor((dateUtc - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds))
    End Function
    ''' <summary>
    ''' "MAJOR MINOR" of the installed copy: major.txt and minor.txt lie beside belvetor.exe in
    ''' the program folder.
    ''' </summary>
    Public Function GetVersionFromWhichWeReRunning() As String
        ' Trim drops the files' trailing line breaks, so "3" plus a newline and "0" plus a newline
        ' yield "3 0".
        GetVersionFromWhichWeReRunning = System.IO.File.ReadAllText(Application.StartupPath & "\major.txt").Trim & " " & System.IO.File.ReadAllText(Application.StartupPath & "\minor.txt").Trim
    End Function
    Public Function ReadINI(ByVal Section As String, ByVal KeyName As String, ByVal FileName As String, ByVal DefaultValue As String) As String
        ' The default stands when the file, the section or the key is absent. Lines before any
        ' section header never match.
        ReadINI = DefaultValue
        If Not CheckFile(FileName) Then Exit Function
        Dim inSection As Boolean = False
        ' The first matching key wins. Each header resets inSection, so a repeated section header
        ' is entered again, and a key in a later copy is still found when earlier copies lack it.
        For Each line As String In System.IO.File.ReadAllLines(FileName)
            line = line.Trim
            If line.StartsWith("[") Then
                inSection = String.Equals(line, "[" & Section & "]", StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso IsINIKey(line, KeyName) Then
                ' Mid is 1-based, so this takes everything after the first equals sign. The
                ' earlier Trim only stripped the ends of the whole line, so "Sound = ON" gives "
                ' ON" with its leading space.
                Return Mid(line, InStr(line, "=") + 1)
            End If
        Next
    End Function
    Private Function IsINIKey(ByVal line As String, ByVal KeyName As String) As Boolean
        ' Only the text before the first equals sign is compared, trimmed and ignoring case, so
        ' "sound = on" matches SOUND. A line with no equals sign never matches.
        IsINIKey = InStr(line, "=") > 0 AndAlso String.Equals(Split(line, "=")(0).Trim, KeyName, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Replaces the key's value in place, or adds the key (and its section) when missing.
    ''' </summary>
    Public Sub WriteINI(ByVal Section As String, ByVal KeyName As String, ByVal Value As String, ByVal FileName As String)
        Dim lines As New List(Of String)
        ' A missing file starts as an empty list, so the first write creates a file holding just
        ' the section and the key.
        If CheckFile(FileName) Then lines.AddRange(System.IO.File.ReadAllLines(FileName))
        Dim sectionLine As Integer = -1
        Dim insertAt As Integer = -1
        For i As Integer = 0 To lines.Count - 1
            Dim line As String = lines(i).Trim
            If line.StartsWith("[") Then
                ' Scanning stops at the first header after the target section, so only the first
                ' copy of that section is searched or extended.
                If sectionLine >= 0 Then Exit For
                If String.Equals(line, "[" & Section & "]", StringComparison.OrdinalIgnoreCase) Then sectionLine = i : insertAt = i + 1
            ElseIf sectionLine >= 0 Then
                If IsINIKey(line, KeyName) Then
                    ' The rewritten line drops the original spacing and key casing and uses
                    ' KeyName as given.
                    lines(i) = KeyName & "=" & Value
                    System.IO.File.WriteAllLines(FileName, lines)
                    Exit Sub
                End If
                ' insertAt tracks the last non-blank line in the section, so a new key goes before
                ' trailing blank lines. Example: header at 0, a key at 1 and a blank at 2 gives
                ' insertAt 2.
                If Len(line) > 0 Then insertAt = i + 1
            End If
        Next
        ' Without the section, its header is appended at the end of the file and the key follows
        ' it.
        If sectionLine < 0 Then
            lines.Add("[" & Section & "]")
            insertAt = lines.Count
        End If
        lines.Insert(insertAt, KeyName & "=" & Value)
        System.IO.File.WriteAllLines(FileName, lines)
    End Sub
    ''' <summary>
    ''' Made through the Windows shell's COM object.
    ''' </summary>
    Public Sub createShortcut(ByVal LinkPath As String, ByVal Folder As String, ByVal ExeName As String, ByVal Arguments As String)
        ' The calls are late-bound through Object, so a failure in the COM object or in Save is
        ' thrown to the caller.
        Dim wsh, lnk As Object
        wsh = CreateObject("WScript.Shell")
        lnk = wsh.CreateShortcut(LinkPath)
        lnk.TargetPath = Folder & "\" & ExeName
        lnk.WorkingDirectory = Folder
        lnk.Arguments = Arguments
        lnk.Save()
        lnk = Nothing
        wsh = Nothing
    End Sub
    Public Sub createWebLink(ByVal LinkPath As String, ByVal URL As String)
        ' Writes the minimal Internet shortcut format, an [InternetShortcut] section with a single
        ' URL key, and replaces any existing file.
        System.IO.File.WriteAllText(LinkPath, "[InternetShortcut]" & vbCrLf & "URL=" & URL & vbCrLf)
    End Sub
    ''' <summary>
    ''' Total bytes of every file below the folder, subfolders included.
    ''' </summary>
    Public Function getFolderSize(ByVal FolderName As String) As Long
        getFolderSize = 0
        ' AllDirectories walks the whole tree in one call. A missing folder or an unreadable
        ' subfolder throws rather than giving a partial sum.
        For Each fi As System.IO.FileInfo In New System.IO.DirectoryInfo(FolderName).GetFiles("*", System.IO.SearchOption.AllDirectories)
            getFolderSize = getFolderSize + fi.Length
        Next
    End Function
    ''' <summary>
    ''' Tells the Windows shell that desktop icons changed (SHCNE_ASSOCCHANGED, SHCNF_IDLIST).
    ''' </summary>
    Public Sub refreshDesktop()
        SHChangeNotify(&H8000000, 0, IntPtr.Zero, IntPtr.Zero)
    End Sub
End Module
