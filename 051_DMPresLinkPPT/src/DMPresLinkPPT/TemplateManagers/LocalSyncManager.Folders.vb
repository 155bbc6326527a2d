Imports System.IO
Imports BrataRex

Namespace DMPresLinkPPT.TemplateManagers
Partial Public Class LocalSyncManager

    ''' <summary>
    ''' Copies the files of one folder to another (with its subfolders when vIncludeSubFolders),
    ''' only those newer than the target's when vOnlyChanged.
    ''' </summary>
    Private Sub SyncFolders(fromPath As String, toPath As String, vIncludeSubFolders As Boolean, vOnlyChanged As Boolean, vProgressStart As Double, progressBar As ProgressBarWindow)
        If Not Directory.Exists(fromPath) Then Exit Sub
        If vIncludeSubFolders Then
            mDOM.oDMVBLib.iFile.CopyFolder3(fromPath, toPath, vOnlyChanged, progressBar, vProgressStart, 1)
            Exit Sub
        End If
        Directory.CreateDirectory(toPath)
        For Each fromFile In Directory.GetFiles(fromPath)
            Dim toFile = Path.Combine(toPath, Path.GetFileName(fromFile))
            If Not vOnlyChanged OrElse DMVBLibB.iFile.FileAMoreRecent(fromFile, toFile) Then File.Copy(fromFile, toFile, True)
        Next
    End Sub

    ''' <summary>
    ''' Copies the changed files of the template's Themes folder.
    ''' </summary>
    Private Sub CopyThemeFiles(fromPath As String, toPath As String)
        SyncFolders(Path.Combine(fromPath, "Themes"), Path.Combine(toPath, "Themes"), True, True, 0, Nothing)
    End Sub

    ''' <summary>
    ''' The template's folder under the server's Backup folder (beside the templates), made if missing.
    ''' </summary>
    Private Function CreateBackupTemplateFolder(serverTemplateFolderPath As String) As String
        Dim templateFolder = serverTemplateFolderPath.TrimEnd("\"c, "/"c)
        Dim backupPath = Path.Combine(Path.GetDirectoryName(templateFolder), "Backup", Path.GetFileName(templateFolder))
        Directory.CreateDirectory(backupPath)
        Return backupPath
    End Function
End Class
End Namespace
