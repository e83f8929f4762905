Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Builds the ZIP of one folder tree for the folder backup.
''' </summary>
Public NotInheritable Class BackRigFolderBackup
    Public Class FolderBackupZipResult
        Public Property IsSuccess As Boolean
        Public Property HasWarnings As Boolean
        Public Property SkippedFileCount As Integer
        Public Property FailureMessage As String = ""
    End Class

    Private Shared ReadOnly SqlDatabaseFileExtensions As String() = {".mdf", ".ldf", ".ndf"}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Zips every file under sourceFolder with its path relative to the folder. When asked, files
    ''' that cannot be opened (locked) and SQL Server data files are left out and counted; each
    ''' skipped file is a warning. A failure comes back in FailureMessage instead of being thrown.
    ''' </summary>
    Public Shared Function BuildFolderBackupZip(sourceFolder As String, zipPath As String, skipLockedFiles As Boolean, skipSqlDatabaseFiles As Boolean, appVersion As String) As FolderBackupZipResult
        Dim result As New FolderBackupZipResult()
        Try
            Dim root = Path.GetFullPath(sourceFolder).TrimEnd(Path.DirectorySeparatorChar)
            If Not Directory.Exists(root) Then Throw New DirectoryNotFoundException($"Folder not found: {sourceFolder}")

            Using zip = ZipFile.Open(zipPath, ZipArchiveMode.Create)
                For Each filePath In Directory.EnumerateFiles(root, "*", SearchOption.AllDirectories)
                    If skipSqlDatabaseFiles AndAlso SqlDatabaseFileExtensions.Contains(Path.GetExtension(filePath).ToLowerInvariant()) Then
                        result.SkippedFileCount += 1
                        Continue For
                    End If

                    Dim entryName = filePath.Substring(root.Length + 1).Replace(Path.DirectorySeparatorChar, "/"c)
                    Try
                        ' The source is opened before the entry is created, so a locked file
                        ' leaves no empty entry behind.
                        Using source As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                            Using target = zip.CreateEntry(entryName, CompressionLevel.Optimal).Open()
                                source.CopyTo(target)
                            End Using
                        End Using
                    Catch ex As IOException When skipLockedFiles
                        result.SkippedFileCount += 1
                    End Try
                Next
            End Using

            result.HasWarnings = result.SkippedFileCount > 0
            result.IsSuccess = True
        Catch ex As Exception
            result.IsSuccess = False
            result.FailureMessage = ex.Message
        End Try
        Return result
    End Function
End Class
