''' <summary>
''' Folder work of the restore: the old data folders are moved aside, the backup's folders are
''' copied in, then the old ones are removed whole.
''' </summary>
Module FileHelper
    ' A folder that is not there is no error; one that cannot be deleted throws.
    Public Sub SafeDeleteDirectory(directoryPath As String)
        If Directory.Exists(directoryPath) Then
            Directory.Delete(directoryPath, True)
        End If
    End Sub

    ' Moves the source folder, when it is there, to the destination, replacing what stands there.
    Public Sub ReplaceDirectory(source As String, destination As String)
        If Directory.Exists(source) Then
            SafeDeleteDirectory(destination)
            Directory.Move(source, destination)
        End If
    End Sub

    ' Copies all files and subfolders, creating the destination.
    Public Sub CopyDirectory(source As String, destination As String)
        FileIO.FileSystem.CopyDirectory(source, destination)
    End Sub
End Module
