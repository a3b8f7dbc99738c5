' Stand-in for the maker's zip library, which cannot be had here: only the members that this product
' calls, handing the work on to System.IO.Compression.
Imports System.IO
Imports System.IO.Compression

Public Enum ExtractExistingFileAction
    [Throw]
    OverwriteSilently
End Enum

''' <summary>
''' A zip archive at a path: an existing one to extract or add to, or a new one that Save creates.
''' </summary>
Public Class ZipFile
    Implements IDisposable

    Private ReadOnly _path As String
    Private ReadOnly _filesToAdd As New List(Of KeyValuePair(Of String, String))

    Public Property ExtractExistingFile As ExtractExistingFileAction

    Public Sub New(path As String)
        _path = path
    End Sub

    ''' <summary>
    ''' Extracts every entry under the folder; an existing file is replaced only with OverwriteSilently.
    ''' </summary>
    Public Sub ExtractAll(directoryName As String)
        Using archive = Compression.ZipFile.OpenRead(_path)
            For Each entry In archive.Entries
                Dim target = Path.Combine(directoryName, entry.FullName)
                If entry.Name = "" Then
                    Directory.CreateDirectory(target)
                Else
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    entry.ExtractToFile(target, ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently)
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Queues a file for Save, stored under the folder given inside the archive ("" for its root).
    ''' </summary>
    Public Sub AddFile(fileName As String, directoryPathInArchive As String)
        _filesToAdd.Add(New KeyValuePair(Of String, String)(fileName, directoryPathInArchive))
    End Sub

    Public Sub Save()
        Using archive = Compression.ZipFile.Open(_path, If(File.Exists(_path), ZipArchiveMode.Update, ZipArchiveMode.Create))
            For Each item In _filesToAdd
                Dim name = item.Key.Substring(item.Key.LastIndexOfAny({"\"c, "/"c}) + 1)
                archive.CreateEntryFromFile(item.Key, If(String.IsNullOrEmpty(item.Value), name, item.Value.Replace("\", "/").TrimEnd("/"c) & "/" & name))
            Next
        End Using
        _filesToAdd.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
