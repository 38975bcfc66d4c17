' Stand-in for Xceed Zip for .NET, which no package registry serves: only the members
' the program calls, doing the work with System.IO and System.IO.Compression.
' It has no licensing of its own; LicenseKey only holds what the program sets.

Namespace Xceed.Zip

    Public NotInheritable Class Licenser
        Public Shared Property LicenseKey As String
    End Class

    ' A zip file seen as a folder: copying its files out extracts it.
    Public Class ZipArchive
        Inherits Xceed.FileSystem.AbstractFolder

        ''' <summary>
        ''' Only CopyFilesTo reads inside the zip here: GetFiles and GetFolders, inherited from
        ''' AbstractFolder, pass the zip file's own path to Directory.GetFiles and
        ''' Directory.GetDirectories, which throw for a file. In Xceed, a ZipArchive lists the files
        ''' and folders stored inside the archive.
        ''' </summary>
        Public Sub New(ByVal zipFile As Xceed.FileSystem.DiskFile)
            MyBase.New(zipFile.FullName)
        End Sub

        Public Overrides Sub CopyFilesTo(ByVal destination As Xceed.FileSystem.AbstractFolder, ByVal recursive As Boolean, ByVal replaceExistingFiles As Boolean)
            Using archive As System.IO.Compression.ZipArchive = ZipFile.OpenRead(FullName)
                For Each entry As ZipArchiveEntry In archive.Entries
                    Dim entryName As String = entry.FullName.Replace("\"c, "/"c)
                    If Not recursive AndAlso entryName.TrimEnd("/"c).Contains("/") Then Continue For
                    Dim target As String = Path.Combine(destination.FullName, entryName)
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    If Not entryName.EndsWith("/") Then entry.ExtractToFile(target, replaceExistingFiles)
                Next
            End Using
        End Sub
    End Class

End Namespace

Namespace Xceed.FileSystem

    Public MustInherit Class FileSystemItem
        Public ReadOnly Property FullName As String

        Protected Sub New(ByVal fullName As String)
            Me.FullName = fullName
        End Sub

        ' The last part of the path; the program builds its paths with backslashes.
        Public ReadOnly Property Name As String
            Get
                Return FullName.TrimEnd("\"c, "/"c).Split("\"c, "/"c).Last()
            End Get
        End Property
    End Class

    Public Class DiskFile
        Inherits FileSystemItem

        Public Sub New(ByVal fullName As String)
            MyBase.New(fullName)
        End Sub

        Public ReadOnly Property Exists As Boolean
            Get
                Return File.Exists(FullName)
            End Get
        End Property
    End Class

    Public MustInherit Class AbstractFolder
        Inherits FileSystemItem

        Protected Sub New(ByVal fullName As String)
            MyBase.New(fullName)
        End Sub

        Public Function GetFiles(ByVal recursive As Boolean) As DiskFile()
            Return Directory.GetFiles(FullName, "*", Depth(recursive)).Select(Function(f) New DiskFile(f)).ToArray()
        End Function

        Public Function GetFolders(ByVal recursive As Boolean) As DiskFolder()
            Return Directory.GetDirectories(FullName, "*", Depth(recursive)).Select(Function(d) New DiskFolder(d)).ToArray()
        End Function

        ' Copies this folder's files, and with recursive its sub-folders, into destination.
        Public Overridable Sub CopyFilesTo(ByVal destination As AbstractFolder, ByVal recursive As Boolean, ByVal replaceExistingFiles As Boolean)
            Directory.CreateDirectory(destination.FullName)
            For Each item As DiskFile In GetFiles(False)
                File.Copy(item.FullName, Path.Combine(destination.FullName, item.Name), replaceExistingFiles)
            Next
            If Not recursive Then Return
            For Each folder As DiskFolder In GetFolders(False)
                folder.CopyFilesTo(New DiskFolder(Path.Combine(destination.FullName, folder.Name)), True, replaceExistingFiles)
            Next
        End Sub

        Private Shared Function Depth(ByVal recursive As Boolean) As SearchOption
            Return If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
        End Function
    End Class

    Public Class DiskFolder
        Inherits AbstractFolder

        Public Sub New(ByVal fullName As String)
            MyBase.New(fullName)
        End Sub

        Public ReadOnly Property Exists As Boolean
            Get
                Return Directory.Exists(FullName)
            End Get
        End Property
    End Class

End Namespace
