' Stand-in for the Windows shell's WScript.Shell, which this machine lacks: CreateShortcut gives
' a shortcut whose Save writes a small text file holding its target, folder and arguments.
<System.Runtime.InteropServices.ProgId("WScript.Shell")>
Public Class WScriptShell
    Public Function CreateShortcut(ByVal LinkPath As String) As WshShortcut
        Return New WshShortcut(LinkPath)
    End Function
End Class

Public Class WshShortcut
    Private ReadOnly linkPath As String
    Public TargetPath As String = ""
    Public WorkingDirectory As String = ""
    Public Arguments As String = ""
    Public Sub New(ByVal linkPath As String)
        Me.linkPath = linkPath
    End Sub
    Public Sub Save()
        System.IO.File.WriteAllLines(linkPath, {"TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory, "Arguments=" & Arguments})
    End Sub
End Class
