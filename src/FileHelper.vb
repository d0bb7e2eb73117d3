''' <summary>
''' Folder work of the restore: the old data folders are removed whole, then the backup's
''' folders are copied in.
''' </summary>
Module FileHelper
    ' A folder that is not there is no error; one that cannot be deleted throws.
    Public Sub SafeDeleteDirectory(directoryPath As String)
        If Directory.Exists(directoryPath) Then
            Directory.Delete(directoryPath, True)
        End If
    End Sub

    ' Copies all files and subfolders, creating the destination.
    Public Sub CopyDirectory(source As String, destination As String)
        FileIO.FileSystem.CopyDirectory(source, destination)
    End Sub
End Module
