Imports System.IO
Imports BrataRex
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods

Namespace DMPresLinkPPT.TemplateManagers
Partial Public Class LocalSyncManager
    Inherits TemplateSyncManager


    ''' <summary>
    ''' Determines if the template system is configured to do a traditional server
    '''    publish.  This does not tell you if there is actually a publishable drive
    '''    to the RalroMex server.
    ''' </summary>
    Public Overrides ReadOnly Property CheckServerForTemplateUpdates As Boolean
        Get
            ' If DirFolders returns Nothing, the null-conditional comparison yields Nothing and
            ' GetValueOrDefault turns it into False, so this is True only when the server template
            ' folder has at least one subfolder.
            Return (DMVBLibB.iFile.DirFolders(TemplateManager.Instance.ServerTemplatePath)?.Count > 0).GetValueOrDefault()
        End Get
    End Property

    Public Overrides ReadOnly Property IsPublishableServerPath As Boolean
        Get
            Return _IsPublishableServerPath
        End Get
    End Property
    Private _IsPublishableServerPath As Boolean = True

    ''' <summary>
    ''' Copies any changed files from the server template folder to their corresponding location in the client template folder.  This will not include the "Backup" folder.
    ''' </summary>
    ''' <param name="copyImages">Determines if the templates' images folder should be synchronized from the server to the client.</param>
    Public Overrides Sub UpdateTemplates(copyImages As Boolean, isCalledOnStartup As Boolean, Optional ByRef rWasCancelled As Boolean = False)
        ' The sync is queued on the WPF dispatcher at Background priority, so this returns before
        ' any copying starts, and the server check runs only when the queued item executes.
        System.Windows.Application.Current.Dispatcher.BeginInvoke(New Action(Sub()
                                                                      If CheckServerForTemplateUpdates Then
                                                                          Using progressBar As New ProgressBarWindow(mDOM.HostApp.HWND, captionName:=mConst.dmPlainCaption, incrementalInterval:=10)
                                                                              ' The server is the source and the client is the
                                                                              ' target, so with mirroring on, local template
                                                                              ' folders that are absent on the server are deleted.
                                                                              SyncTemplates(TemplateManager.Instance.ServerTemplatePath, TemplateManager.Instance.ClientTemplatePath, progressBar, copyImages)
                                                                          End Using
                                                                      End If
                                                                  End Sub),
                                  Windows.Threading.DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Copies any changed files from the client template folder to their corresponding location in the server template folder.  This will not include the "Backup" folder.
    ''' </summary>
    Public Overrides Sub PublishTemplates()
        Using progressBar As New ProgressBarWindow(mDOM.HostApp.HWND, captionName:=mConst.dmPlainCaption, incrementalInterval:=10)
            ' The direction is reversed from UpdateTemplates. Images are always included, and with
            ' mirroring on, server template folders that are absent locally are deleted, except
            ' Backup.
            SyncTemplates(TemplateManager.Instance.ClientTemplatePath, TemplateManager.Instance.ServerTemplatePath, progressBar, True)
        End Using
    End Sub

    ''' <summary>
    ''' Copies all files from the Server Template folder to the Server Template Backup folder.
    ''' </summary>
    Public Overrides Sub BackupServerTemplate(serverTemplateFolderPath As String)
        ' The backup path is created first, and the copy runs only if both paths validate;
        ' otherwise nothing is copied and nothing is reported.
        Dim serverTemplateBackupPath = CreateBackupTemplateFolder(serverTemplateFolderPath)

        If DMVBLibB.iFile.PathIsValid(serverTemplateBackupPath) AndAlso
           DMVBLibB.iFile.PathIsValid(serverTemplateFolderPath) Then
            Using progressBar As New ProgressBarWindow(mDOM.HostApp.HWND, captionName:=mConst.dmPlainCaption, incrementalInterval:=10)
                mDOM.oDMVBLib.iFile.CopyFolder3(serverTemplateFolderPath, serverTemplateBackupPath, True, progressBar, 0, 2)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Copies any changed files from the server metadata folder to the client metadata folder.
    ''' </summary>
    Public Overrides Sub UpdateMetadata()
        Using progressBar As New ProgressBarWindow(mDOM.HostApp.HWND, captionName:=mConst.dmPlainCaption, incrementalInterval:=10)
            mDOM.oDMVBLib.iFile.CopyFolder3(TemplateManager.Instance.ServerTemplateMetadataPath, TemplateManager.Instance.ClientTemplateMetadataPath, True, progressBar, 0, 1)
        End Using
    End Sub

    ''' <summary>
    ''' Copies any changed files from the client metadata folder to the server metadata folder.
    ''' </summary>
    Public Overrides Sub PublishMetadata(serverMetadataFolderPath As String)
        Using progressBar As New ProgressBarWindow(mDOM.HostApp.HWND, captionName:=mConst.dmPlainCaption, incrementalInterval:=10)
            ' The target is the caller's path, not ServerTemplateMetadataPath, so a publish can go
            ' to a different folder than the one UpdateMetadata reads from.
            mDOM.oDMVBLib.iFile.CopyFolder3(TemplateManager.Instance.ClientTemplateMetadataPath, serverMetadataFolderPath, True, progressBar, 0, 2)
        End Using
    End Sub

    ''' <summary>
    ''' Recursively copies any changed files from one folder to another.  This does not include the "Backup" folder.
    ''' </summary>
    ''' <param name="fromPath">The folder path from which to copy files.</param>
    ''' <param name="toPath">The folder path to which to copy files to.</param>
    ''' <param name="progressBar">Optional progress bar to show progress to the user. </param>
    ''' <param name="copyImages">Determines if the templates' images folder should be synchronized.</param>
    ''' <remarks>This operation is performed by looping through every sub directory of the 'source' folder, and then
    ''' recursively copying only the new/changed files from that sub directory by calling <see cref="SyncFolders"/>.
    ''' </remarks>
    Private Sub SyncTemplates(fromPath As String,
                              toPath As String,
                              Optional progressBar As ProgressBarWindow = Nothing,
                              Optional copyImages As Boolean = False)
        Try
            Dim subFolders = DMVBLibB.iFile.DirFolders(fromPath)
            ' Returning here before DeleteTemplates matters: if the source cannot be listed,
            ' mirroring would otherwise see every target folder as missing and delete it.
            If subFolders Is Nothing Then
                Return
            End If

            Dim totalCount = subFolders.Count
            Dim totalSize = If(totalCount > 0, totalCount, 1) 'totalSize must be > 0 to avoid error "Division by Zero"
            Dim progressIncrement As Double
            Dim progressLevel As Double
            If progressBar IsNot Nothing Then
                ' Each top-level folder advances the bar by an equal share from its current level.
                ' For example, 4 subfolders starting at 0 give 25, 50, 75, 100. Backup counts
                ' toward the share even though it is skipped.
                progressIncrement = 100 / totalSize
                progressLevel = progressBar.ProgressLevel
            End If

            For Each subFolder As String In subFolders
                If progressBar IsNot Nothing Then
                    progressLevel = progressLevel + progressIncrement
                    progressBar.Update("Synchronizing Template", progressLevel)
                End If

                ' Backup is skipped in any letter case, so backups are never copied into the
                ' target.
                If Not subFolder.EqualsIgnoreCase("Backup") Then
                    Dim subFolderFromPath = Path.Combine(fromPath, subFolder)
                    Dim subFolderToPath = Path.Combine(toPath, subFolder)

                    DMVBLibB.iFile.PathIsValid(subFolderToPath, True)

                    'sync the documents folder
                    SyncFolders(subFolderFromPath, subFolderToPath, False, True, 0, Nothing)

                    'copy any changed themes
                    CopyThemeFiles(subFolderFromPath, subFolderToPath)

                    'loop through sub folders not related to the documents folder and check to see if they have changed
                    Dim documentFolderNames = DMVBLibB.iFile.DirFolders(subFolderFromPath)
                    For Each documentFolderName As String In If(documentFolderNames, New Collection)
                        Dim fromDocumentFolderPath = Path.Combine(subFolderFromPath, documentFolderName)
                        Dim toDocumentFolderPath = Path.Combine(subFolderToPath, documentFolderName)
                        ' Themes is skipped because CopyThemeFiles above already handled it.
                        If Not documentFolderName.EqualsIgnoreCase("Themes") Then
                            'Images folder will only be synced if "Copy Images" option is active
                            If documentFolderName.EqualsIgnoreCase("Images") Then
                                ' Images are left untouched unless copyImages is set.
                                ' PublishTemplates always passes True.
                                If copyImages Then
                                    mDOM.oDMVBLib.iFile.CopyFolder3(fromDocumentFolderPath, toDocumentFolderPath, True, progressBar, 0, 1)
                                End If
                            Else
                                SyncFolders(fromDocumentFolderPath, toDocumentFolderPath, True, False, 0, Nothing)
                            End If
                        End If
                    Next documentFolderName
                End If
            Next subFolder

            'Delete folders that are not in the source path
            DeleteTemplates(fromPath, toPath, progressBar)

            ' Mirror deletion resets the bar to 0, so this restores it to 100 at the end.
            If progressBar IsNot Nothing Then
                progressBar.Update("Templates Updated", 100)
            End If

        Catch ex As Exception
            ' Any failure ends the whole sync after logging. Folders already copied stay copied,
            ' and deletion does not run if the failure came before it.
            Logger.LogError("An error occurred while trying to sync templates", ex)
        End Try
    End Sub


    ''' <summary>Deletes base level folders in the target path if they are not present in the source path</summary>
    ''' <param name="fromPath">The folder path from which files are coming.</param>
    ''' <param name="toPath">The folder path to which files are going.</param>
    ''' <param name="progressBar">Optional progress bar to show progress to the user. </param>
    Private Sub DeleteTemplates(fromPath As String, toPath As String, Optional progressBar As ProgressBarWindow = Nothing)
        Try
            ' Mirroring is a per-user opt-in. When it is off, the target keeps folders that the
            ' source no longer has.
            If Not mPL.ShouldMirrorServer() Then
                Logger.LogInfo("Mirroring server is NOT active.")
                Return
            End If

            Logger.LogInfo("Mirroring server is active. Extraneous directories will be deleted.")

            ' Only top-level folders are compared, so extra nested folders inside a kept template
            ' are not removed here.
            Dim subFoldersInTargetNotFoundInSource As List(Of String) = FoldersNotInSourcePath(fromPath, toPath)
            Dim totalFolders As Integer = subFoldersInTargetNotFoundInSource.Count

            'IF statement to avoid "Division by Zero" error
            If totalFolders = 0 Then
                Return
            End If

            Dim progressIncrement As Double
            If progressBar IsNot Nothing Then
                ' Deletion progress restarts at 0. For example, 4 extra folders advance the bar 25
                ' each. A skipped Backup still counts, so the bar can stop short of 100 until the
                ' final update in SyncTemplates.
                progressBar.ProgressLevel = 0
                progressIncrement = 100 / totalFolders
            End If

            For Each subFolderNotFoundInSource As String In subFoldersInTargetNotFoundInSource
                'Do not delete the Backup folder in the toPath
                If Not IsFolderBaseNameEqualTo(subFolderNotFoundInSource, "Backup") Then
                    If progressBar IsNot Nothing Then
                        Dim progressLevel As Double = progressBar.ProgressLevel + progressIncrement
                        progressBar.Update("Deleting Templates", progressLevel)
                    End If
                    ' The whole directory and its contents are removed.
                    DMVBLibB.iFile.DeleteDirectory(subFolderNotFoundInSource)
                End If
            Next subFolderNotFoundInSource
        Catch ex As Exception
            Logger.LogError("There was an error while deleting templates at the target path", ex)
        End Try
    End Sub

    ''' <summary>Determines if the provided folder path base name is equal to the given target name.  This is to
    ''' protect the base level backup folder from deletion.  We do not want to delete any top level (base level)
    ''' backup folder.
    ''' </summary>
    ''' <param name="folderPath">Folder path to check base name against.</param>
    ''' <param name="targetName">Name that the folder base name will be compared to.</param>
    ''' <returns>Returns True if the folder's base name is equal to targetName.</returns>
    Private Function IsFolderBaseNameEqualTo(folderPath As String, targetName As String) As Boolean
        Try
            Dim folderBaseName As String = GetFolderBaseName(folderPath)
            ' A base name that cannot be determined counts as a match, so an unidentifiable folder
            ' is kept rather than deleted.
            If folderBaseName Is Nothing OrElse folderBaseName.EqualsIgnoreCase(targetName) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Logger.LogError("Failed to check to see if the folder base name is equal to the targetName", ex)
            ' Errors also answer True for the same reason: when in doubt, keep the folder.
            Return True
        End Try
    End Function

    ''' <summary>Extracts the base name from the given file path.</summary>
    ''' <param name="folderPath">Folder path from which to extract the base name.</param>
    ''' <returns>The base name from the given file path. </returns>
    Private Function GetFolderBaseName(folderPath As String) As String
        Try
            Dim directoryInfo As New DirectoryInfo(folderPath)
            ' Name is the last path segment, for example "Backup" for a path ending in \Backup.
            Return directoryInfo.Name
        Catch ex As Exception
            Logger.LogError("Unable to detect the folder base name", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>Gets a list of the folders that are in the target path, but not in the source path. </summary>
    ''' <param name="vSourcePath">The full path for the source folder.</param>
    ''' <param name="vTargetPath">The full path for the target folder.</param>
    ''' <returns>A list of the folders that are in the target path, but not in the source path. </returns>
    Private Function FoldersNotInSourcePath(vSourcePath As String, vTargetPath As String) As List(Of String)
        Try
            Dim foldersNotInSource As New List(Of String)

            ' With no source or target, the list is empty, so mirroring deletes nothing.
            If vSourcePath Is Nothing OrElse vTargetPath Is Nothing Then
                Logger.LogWarning("An empty source or target folder path was passed in.")
                Return foldersNotInSource
            End If

            Dim targetSubFolders As Collection = DMVBLibB.iFile.DirFolders(vTargetPath)
            If targetSubFolders.Count = 0 Then
                Return foldersNotInSource
            End If

            For Each targetSubFolder As String In targetSubFolders
                Dim sourceSubFolderpath = Path.Combine(vSourcePath, targetSubFolder)
                Dim targetSubFolderPath = Path.Combine(vTargetPath, targetSubFolder)

                ' Directory.Exists also returns False when the path cannot be accessed, so an
                ' unreachable source subfolder marks its target counterpart for deletion.
                If Not Directory.Exists(sourceSubFolderpath) Then
                    foldersNotInSource.Add(targetSubFolderPath)
                End If
            Next targetSubFolder

            Return foldersNotInSource
        Catch ex As Exception
            Logger.LogError("There was an error finding the differences between the source and target paths", ex)
            ' Any failure returns an empty list, so mirroring deletes nothing instead of acting on
            ' a partial list.
            Return New List(Of String)
        End Try
    End Function

End Class
End Namespace
