' Stand-in for the Scripting.FileSystemObject COM class of Windows: the members the code calls,
' over System.IO.
Imports System.Runtime.InteropServices

Namespace Scripting

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function GetFolder(ByVal path As String) As Folder
            Return New Folder(New DirectoryInfo(path))
        End Function
    End Class

    Public Class Folder
        Private ReadOnly Dir As DirectoryInfo

        Public Sub New(ByVal d As DirectoryInfo)
            Dir = d
        End Sub

        Public ReadOnly Property Files As List(Of FileItem)
            Get
                Return Dir.GetFiles().OrderBy(Function(f) f.Name).Select(Function(f) New FileItem(f)).ToList()
            End Get
        End Property
    End Class

    ' A File of the folder's Files.
    Public Class FileItem
        Private ReadOnly Info As FileInfo

        Public Sub New(ByVal f As FileInfo)
            Info = f
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Info.Name
            End Get
        End Property

        Public ReadOnly Property Size As Long
            Get
                Return Info.Length
            End Get
        End Property

        Public ReadOnly Property DateLastModified As Date
            Get
                Return Info.LastWriteTime
            End Get
        End Property
    End Class

End Namespace
