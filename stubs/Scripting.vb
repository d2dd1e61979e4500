' Stand-in for the Scripting runtime's COM objects (Windows only), made by VB CreateObject:
' Scripting.Dictionary is .NET's own dictionary; Scripting.FileSystemObject reads folders and files
' through System.IO, taking "\" as well as "/" as the separator, as it does on Windows.
Imports System.Runtime.InteropServices

Namespace Scripting

    <ProgId("Scripting.Dictionary")>
    Public Class Dictionary
        Inherits Generic.Dictionary(Of Object, Object)

        ' Keys() gives the keys as an array, as the COM object's does.
        Public Shadows Function Keys() As Object()
            Return MyBase.Keys.ToArray()
        End Function
    End Class

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Friend Shared Function Local(ByVal p As String) As String
            Return p.Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Function

        Public Function FolderExists(ByVal FolderSpec As String) As Boolean
            Return IO.Directory.Exists(Local(FolderSpec))
        End Function

        Public Function GetFolder(ByVal FolderSpec As String) As Folder
            If Not FolderExists(FolderSpec) Then Throw New IO.DirectoryNotFoundException("Path not found: " & FolderSpec)
            Return New Folder(New IO.DirectoryInfo(Local(FolderSpec)))
        End Function

        ' The extension of the path's last part, without the dot ("" when it has none).
        Public Function GetExtensionName(ByVal Path As String) As String
            Return IO.Path.GetExtension(Local(Path)).TrimStart("."c)
        End Function
    End Class

    ' What a folder and a file share.
    Public MustInherit Class Entry
        Protected ReadOnly Info As IO.FileSystemInfo

        Friend Sub New(ByVal info As IO.FileSystemInfo)
            Me.Info = info
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Info.Name
            End Get
        End Property

        Public ReadOnly Property DateLastModified As Date
            Get
                Return Info.LastWriteTime
            End Get
        End Property
    End Class

    Public Class Folder
        Inherits Entry

        Friend Sub New(ByVal dir As IO.DirectoryInfo)
            MyBase.New(dir)
        End Sub

        Private ReadOnly Property Dir As IO.DirectoryInfo
            Get
                Return CType(Info, IO.DirectoryInfo)
            End Get
        End Property

        ' The bytes of every file in the folder and its subfolders.
        Public ReadOnly Property Size As Long
            Get
                Return Dir.GetFiles("*", IO.SearchOption.AllDirectories).Sum(Function(f) f.Length)
            End Get
        End Property

        Public ReadOnly Property DateCreated As Date
            Get
                Return Dir.CreationTime
            End Get
        End Property

        Public ReadOnly Property SubFolders As List(Of Folder)
            Get
                Return Dir.GetDirectories().OrderBy(Function(d) d.Name, StringComparer.OrdinalIgnoreCase).Select(Function(d) New Folder(d)).ToList()
            End Get
        End Property

        Public ReadOnly Property Files As List(Of File)
            Get
                Return Dir.GetFiles().OrderBy(Function(f) f.Name, StringComparer.OrdinalIgnoreCase).Select(Function(f) New File(f)).ToList()
            End Get
        End Property
    End Class

    Public Class File
        Inherits Entry

        Friend Sub New(ByVal info As IO.FileInfo)
            MyBase.New(info)
        End Sub

        Public ReadOnly Property Size As Long
            Get
                Return CType(Info, IO.FileInfo).Length
            End Get
        End Property
    End Class
End Namespace
