' Stand-in for the Windows scripting runtime's Scripting.FileSystemObject, which this machine
' lacks: only the members the program calls, read from the real file system.
<System.Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject
    ''' <summary>
    ''' A folder that does not exist still gives an object here, unlike the scripting runtime, whose
    ''' GetFolder raises a path-not-found error. In this stub the failure comes later, when
    ''' SubFolders or Files is read.
    ''' </summary>
    Public Function GetFolder(ByVal FolderPath As String) As FsoFolder
        Return New FsoFolder(New System.IO.DirectoryInfo(FolderPath))
    End Function
End Class

Public Class FsoFolder
    Private ReadOnly info As System.IO.DirectoryInfo
    Public Sub New(ByVal info As System.IO.DirectoryInfo)
        Me.info = info
    End Sub
    Public ReadOnly Property Path As String
        Get
            Return info.FullName
        End Get
    End Property
    Public ReadOnly Property SubFolders As List(Of FsoFolder)
        Get
            Return info.GetDirectories().Select(Function(d) New FsoFolder(d)).ToList()
        End Get
    End Property
    Public ReadOnly Property Files As List(Of FsoFile)
        Get
            Return info.GetFiles().Select(Function(f) New FsoFile(f)).ToList()
        End Get
    End Property
End Class

Public Class FsoFile
    Private ReadOnly info As System.IO.FileInfo
    Public Sub New(ByVal info As System.IO.FileInfo)
        Me.info = info
    End Sub
    Public ReadOnly Property Name As String
        Get
            Return info.Name
        End Get
    End Property
    Public ReadOnly Property Size As Long
        Get
            Return info.Length
        End Get
    End Property
End Class
