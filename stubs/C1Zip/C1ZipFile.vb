' Stand-in for the commercial C1.C1Zip library, which NuGet does not serve: the zip file that
' Support.compress creates or opens, and the Entries.Add that AddFileList calls. The archive work
' is handed on to System.IO.Compression.
Imports System.IO
Imports System.IO.Compression

Namespace C1.C1Zip

    ''' <summary>
    ''' One zip archive on disk, chosen by Create or Open; Entries adds files to it.
    ''' </summary>
    Public Class C1ZipFile
        Private _entries As New C1ZipEntryCollection

        ''' <summary>
        ''' Makes an empty archive at path, replacing any file there, and selects it.
        ''' </summary>
        Public Sub Create(ByVal path As String)
            Using archive As ZipArchive = ZipFile.Open(path, ZipArchiveMode.Create)
            End Using
            _entries.ArchivePath = path
        End Sub

        ''' <summary>
        ''' Selects the existing archive at path.
        ''' </summary>
        Public Sub Open(ByVal path As String)
            If Not File.Exists(path) Then Throw New FileNotFoundException("Zip file not found.", path)
            _entries.ArchivePath = path
        End Sub

        Public ReadOnly Property Entries As C1ZipEntryCollection
            Get
                Return _entries
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The entries of the selected archive.
    ''' </summary>
    Public Class C1ZipEntryCollection
        Friend ArchivePath As String

        ''' <summary>
        ''' Adds the file as an entry named by its last pathLevels folders and its name (0: the
        ''' name alone), replacing an entry of the same name.
        ''' </summary>
        Public Sub Add(ByVal fileName As String, ByVal pathLevels As Integer)
            If ArchivePath Is Nothing Then Throw New InvalidOperationException("No zip file is open.")
            Dim parts() As String = fileName.Split("\"c, "/"c)
            Dim first As Integer = Math.Max(0, parts.Length - 1 - pathLevels)
            Dim entryName As String = String.Join("/", parts, first, parts.Length - first)
            Using archive As ZipArchive = ZipFile.Open(ArchivePath, ZipArchiveMode.Update)
                Dim old As ZipArchiveEntry = archive.GetEntry(entryName)
                If old IsNot Nothing Then old.Delete()
                archive.CreateEntryFromFile(fileName, entryName)
            End Using
        End Sub
    End Class

End Namespace
