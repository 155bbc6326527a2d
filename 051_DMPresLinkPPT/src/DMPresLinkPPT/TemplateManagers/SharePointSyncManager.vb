' Synchronizes local PresLink template and metadata folders from a SharePoint Online server
' location. UpdateTemplates asks the update service for permission and opens a cancelable progress
' meter, which also creates a fresh CancellationTokenSource. It then fetches a delta of server
' items, picks the files whose local copy needs replacing, and downloads them. When mirroring is
' on, it deletes local items the delta does not account for, and finally it stores the new delta.
' UpdateMetadata follows the same fetch-and-download path for metadata, with no stored delta and
' no deletion. The token source is valid only between StartProgressMeter and EndProgressMeter, so
' every use of it must sit between those two calls.
Imports System.IO
Imports System.Threading
Imports DMPresLinkPPT.Configuration
Imports DMPresLinkPPT.TemplateManagers.TemplateFiles
Imports DMPresLinkPPT.TemplateManagers.TemplatePromptSetting
Imports EvtaTra.Utilities
Imports DMVBLibB.Infrastructure
Imports DMVBLibB.Interfaces
Imports BelreVo.Interop.OfficeProgressMeter
Imports BelreVo.Office.Productivity.Core.Clients.Downloads
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
Imports BelreVo.Utilities.OfficeProgressMeter

Namespace DMPresLinkPPT.TemplateManagers
    Public Class SharePointSyncManager
        Inherits TemplateSyncManager

        ''' <summary>
        ''' Nothing in this class assigns this field after initialization, so
        ''' CheckServerForTemplateUpdates always reports True.
        ''' </summary>
        Private _CheckServerForTemplateUpdates As Boolean = True
        ''' <summary>
        ''' Never reassigned in this class, so IsPublishableServerPath always reports False; this
        ''' matches publishing throwing NotSupportedException.
        ''' </summary>
        Private _IsPublishableServerPath As Boolean = False
        Private ReadOnly _progressMeter As IProgressMeter
        Private ReadOnly _sharepointOnlineFileDownloader As IAsyncSharePointOnlineFilesDownloader
        Private ReadOnly _templatesFileLocations As ITemplatesFileLocations
        Private ReadOnly _templateFileFactory As ITemplateFileFactory
        Private ReadOnly _deltaMetadataRepository As IDeltaMetadataRepository
        Private ReadOnly _windowHandleProvider As IWindowHandleProvider
        Private ReadOnly _updateService As ITemplateUpdateService
        Private ReadOnly _deltaMetadataService As IDeltaMetadataService
        Private ReadOnly _templateDirDeltaService As ITemplateDirDeltaService
        ''' <summary>
        ''' Stays Nothing until StartProgressMeter runs. Each sync then replaces it with a new
        ''' source, and EndProgressMeter disposes it.
        ''' </summary>
        Private _cancellationTokenSource As CancellationTokenSource = Nothing

        Public Overrides ReadOnly Property CheckServerForTemplateUpdates() As Boolean
            Get
                Return _CheckServerForTemplateUpdates
            End Get
        End Property
        Public Overrides ReadOnly Property IsPublishableServerPath() As Boolean
            Get
                Return _IsPublishableServerPath
            End Get
        End Property

        ''' <summary>
        ''' Wires the production implementations. The delta metadata service is built on the shared
        ''' DeltaMetadataRepository.Instance, while this manager's own repository field receives a
        ''' newly constructed DeltaMetadataRepository.
        ''' </summary>
        Public Sub New()
            Me.New(New ProgressMeter(),
                   New SharePointOnlineFilesDownloader(),
                   New DeltaMetadataRepository(),
                   mDOM.oDMVBLib.iFileLocations,
                   New TemplateFiles.TemplateFileFactory(New FileInfoAbstractions()),
                   PowerPointServiceCollection.GetWindowHandlerProvider(),
                   New TemplateUpdateService(SharePointOnlineFactories.CreateOrGetTokenManager(), TemplateUpdatesPromptFactory.PromptSettingsInstance),
                   New DeltaMetadataService(DeltaMetadataRepository.Instance),
                   PowerPointServiceCollection.GetTemplateDirDeltaService())
        End Sub

        Public Sub New(progressMeter As IProgressMeter,
                       sharepointOnlineFileDownloader As IAsyncSharePointOnlineFilesDownloader,
                       deltaMetadataRepository As IDeltaMetadataRepository,
                       templatesFileLocations As ITemplatesFileLocations,
                       templateFileFactory As ITemplateFileFactory,
                       windowHandleProvider As IWindowHandleProvider,
                       updateService As ITemplateUpdateService,
                       deltaMetadataService As IDeltaMetadataService,
                       templateDirDeltaService As ITemplateDirDeltaService)
            _progressMeter = progressMeter
            _sharepointOnlineFileDownloader = sharepointOnlineFileDownloader
            _deltaMetadataRepository = deltaMetadataRepository
            _templatesFileLocations = templatesFileLocations
            _templateFileFactory = templateFileFactory
            _windowHandleProvider = windowHandleProvider
            _updateService = updateService
            _deltaMetadataService = deltaMetadataService
            _templateDirDeltaService = templateDirDeltaService
        End Sub

        ''' <summary>
        ''' If CanUpdate refuses, the call reports a cancellation and returns without opening the
        ''' progress meter. Exceptions from the sync are not caught here; they reach the caller
        ''' after the Finally block has closed the meter.
        ''' </summary>
        Public Overrides Sub UpdateTemplates(copyImages As Boolean, isCalledOnStartup As Boolean, Optional ByRef rWasCancelled As Boolean = False)
            If Not _updateService.CanUpdate(isCalledOnStartup) Then
                rWasCancelled = True
                Exit Sub
            End If

            Try
                StartProgressMeter()
                UpdateTemplatesHelper(copyImages, _cancellationTokenSource.Token)
            Finally
                ' Read before EndProgressMeter completes the meter, so the flag reflects a user
                ' cancel even when the sync threw.
                rWasCancelled = _progressMeter.IsCanceled()
                EndProgressMeter()
            End Try
        End Sub

        Public Overrides Sub PublishTemplates()
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub BackupServerTemplate(serverTemplateFolderPath As String)
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' Unlike UpdateTemplates, this path logs and swallows every error, downloads with
        ''' copyImages left at its default of False, stores no delta and never deletes local files.
        ''' </summary>
        Public Overrides Sub UpdateMetadata()
            Try
                Dim serverMetadataFolderPath = _templatesFileLocations.UpdatesPresLinkMetadataPath()
                Dim localMetadataFolderPath = _templatesFileLocations.PresLinkLocalMetadataPath

                StartProgressMeter()
                ' Task.Run moves the async call onto the thread pool before the blocking
                ' GetResult, so its continuations do not need the caller's synchronization context
                ' while that thread waits.
                Dim newDelta = Task.Run(Function() _templateDirDeltaService.GetTemplateDirDeltaAsync(serverMetadataFolderPath, Nothing, _cancellationTokenSource.Token)).GetAwaiter().GetResult()

                Dim filesToDownload = GetFilesToDownload(serverMetadataFolderPath, localMetadataFolderPath, newDelta)
                DownloadFromServer(filesToDownload, _cancellationTokenSource.Token)
            Catch ex As Exception
                Logger.LogError(ex.ToString())
            Finally
                EndProgressMeter()
            End Try
        End Sub

        Public Overrides Sub PublishMetadata(serverMetadataFolderPath As String)
            Throw New NotSupportedException()
        End Sub

        Private Sub UpdateTemplatesHelper(copyImages As Boolean, cancellationToken As CancellationToken)
            Dim serverTemplatesFolderPath = _templatesFileLocations.UpdatesPresLinkTemplatesPath()
            Dim localTemplatesFolderPath = _templatesFileLocations.PresLinkLocalTemplatesPath

            ' The stored delta state is passed to the delta service and later saved together with
            ' the new delta, so both calls must use the same server folder path.
            Dim deltaMetadata = _deltaMetadataService.RetrieveAndValidateDeltaMetadata(serverTemplatesFolderPath)
            Dim nextDelta = Task.Run(Function() _templateDirDeltaService.GetTemplateDirDeltaAsync(serverTemplatesFolderPath, deltaMetadata, cancellationToken)).GetAwaiter().GetResult()
            Dim filesToDownload As IEnumerable(Of (String, String)) = GetFilesToDownload(serverTemplatesFolderPath, localTemplatesFolderPath, nextDelta, copyImages)

            ' DownloadFromServer throws on any failed file. That skips both the mirroring deletion
            ' and StoreDeltaMetadata below, so the same changes are fetched again on the next run.
            DownloadFromServer(filesToDownload, cancellationToken)

            If mPL.ShouldMirrorServer() Then
                DeleteExtraneousLocalTemplateItems(nextDelta, _templatesFileLocations.PresLinkLocalTemplatesPath, copyImages)
            End If

            ' A failure to persist the delta is only logged: the downloaded files stay in place
            ' and the update still counts as finished.
            Try
                _deltaMetadataRepository.StoreDeltaMetadata(nextDelta, deltaMetadata)
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Resets the meter to 0%. An empty list never reaches the downloader, and a False result
        ''' from it becomes an InvalidOperationException.
        ''' </summary>
        Private Sub DownloadFromServer(filesToDownload As IEnumerable(Of (String, String)), cancellationToken As CancellationToken)
            _progressMeter.Update("Checking for server updates", 0)

            If filesToDownload.Any() Then
                ' Each progress report, a percentage and a file path, goes to
                ' UpdateSharePointDownloadsProgress.
                Dim downloadProgress As New Progress(Of (Double, String))(AddressOf UpdateSharePointDownloadsProgress)
                Dim success = Task.Run(Async Function() Await _sharepointOnlineFileDownloader.DownloadSharePointFilesAsync(filesToDownload, downloadProgress, cancellationToken)).GetAwaiter().GetResult()
                If Not success Then
                    Throw New InvalidOperationException($"{NameOf(SharePointSyncManager)} : One or more files failed to download. " &
                                                        "New delta token will not be stored and user will be required to redownload.")
                End If
            End If
        End Sub
        ''' <summary>
        ''' Walks each top-level local folder that DirFolders returns, not files lying directly in
        ''' clientTemplatePath. For each folder, nested directories are checked against the server's
        ''' folder items and deleted first, then the remaining nested files are checked against the
        ''' server's file items. Any exception stops the remaining deletions and is only logged.
        ''' </summary>
        Private Sub DeleteExtraneousLocalTemplateItems(delta As TemplateDirDelta, clientTemplatePath As String, copyImages As Boolean)
            Try
                Logger.LogInfo("Mirroring server is active. Extraneous files and directories will be deleted.")

                Dim allLocalItems = DMVBLibB.iFile.DirFolders(clientTemplatePath)

                If allLocalItems Is Nothing Then
                    Return
                End If

                For Each localItem As String In allLocalItems
                    ' The leading backslash is trimmed because Path.Combine returns a rooted
                    ' second argument on its own: for example, Path.Combine("C:\T", "\Sub") gives
                    ' "\Sub" instead of "C:\T\Sub".
                    Dim fullLocalPath As String = Path.Combine(clientTemplatePath, localItem.TrimStart("\"c))
                    Dim allLocalFolderPaths() As String = Directory.GetDirectories(fullLocalPath, "*", SearchOption.AllDirectories)
                    ' Folders are checked with ignoreRootXmls set to True; files below are checked
                    ' with it set to False.
                    For Each folderToDelete As String In GetDriveItemsToRemove(delta.TemplateDirItems.Where(Function(item) item.IsFolder AndAlso Not String.IsNullOrWhiteSpace(item.FullUrl)), allLocalFolderPaths, True, copyImages, False, True).ToArray()
                        DMVBLibB.iFile.DeleteDirectory(folderToDelete)
                    Next

                    Dim allLocalFiles() As String = Directory.GetFiles(fullLocalPath, "*", SearchOption.AllDirectories)
                    For Each fileToDelete As String In GetDriveItemsToRemove(delta.TemplateDirItems.Where(Function(item) Not item.IsFolder AndAlso Not String.IsNullOrWhiteSpace(item.FullUrl)), allLocalFiles, False, copyImages, False, False).ToArray()
                        ' Files are listed after the folder deletions above, but this check still
                        ' skips any path that no longer exists before TryKill is called.
                        If File.Exists(fileToDelete) Then
                            DMVBLibB.iFile.TryKill(fileToDelete)
                        End If
                    Next
                Next
            Catch ex As Exception
                Logger.LogError("There was an error while deleting templates at the target path", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the local paths whose template file object declines to preserve them, given the
        ''' server drive items. A null localItems yields an empty list. An empty drive item set
        ''' returns every local item, so with no server items, localItems {"a","b"} comes back as
        ''' {"a","b"}, all marked for removal.
        ''' </summary>
        Friend Function GetDriveItemsToRemove(driveItems As IEnumerable(Of TemplateDirDriveItem), localItems As IEnumerable(Of String), isFolder As Boolean, copyImages As Boolean, Optional ignoreThemesXml As Boolean = False, Optional ignoreRootXmls As Boolean = False) As IEnumerable(Of String)
            If localItems Is Nothing Then
                Return New List(Of String)
            End If

            ' The drive items are materialized once, reusing them if they are already an array.
            ' That way the caller's Where filter is not re-run for every local item checked below.
            Dim cachedDriveItems As TemplateDirDriveItem() = TryCast(driveItems, TemplateDirDriveItem())
            If cachedDriveItems Is Nothing Then
                cachedDriveItems = If(driveItems?.ToArray(), Array.Empty(Of TemplateDirDriveItem)())
            End If
            If Not cachedDriveItems.Any() Then
                Return If(localItems, New List(Of String))
            End If

            Dim item_list As New List(Of String)
            ' The server and client roots are passed to each ShouldPreserveLocalItem call so it
            ' can relate server URLs to local paths.
            Dim templatesServerPath As String = _templatesFileLocations.UpdatesPresLinkTemplatesPath()
            Dim templatesClientPath As String = _templatesFileLocations.PresLinkLocalTemplatesPath

            For Each item As String In localItems
                Dim templateFile = _templateFileFactory.Create(item, copyImages)
                If Not templateFile.ShouldPreserveLocalItem(isFolder, cachedDriveItems, templatesServerPath, templatesClientPath, copyImages, ignoreThemesXml, ignoreRootXmls) Then
                    item_list.Add(item)
                End If
            Next

            Return item_list
        End Function

        ''' <summary>
        ''' Produces (download URL, local path) pairs for non-folder delta items that have a URL and
        ''' whose local file reports it should be refreshed. Any exception is logged and rethrown
        ''' with its original stack trace.
        ''' </summary>
        Private Function GetFilesToDownload(serverPath As String, localPath As String, delta As TemplateDirDelta, Optional copyImages As Boolean = False) As IEnumerable(Of (String, String))
            Try
                Dim filesToDownload As New List(Of (String, String))
                For Each item As TemplateDirDriveItem In delta.TemplateDirItems.Where(Function(driveItem) Not driveItem.IsFolder AndAlso Not String.IsNullOrWhiteSpace(driveItem.FullUrl))
                    ' Maps the item's server URL under serverPath to the matching location under
                    ' localPath.
                    Dim localFilepath As String = TemplatePathUtils.ConvertTemplateFileUrlToLocalPath(serverPath, item.FullUrl, localPath)
                    ' Only the clock time of the server's DateTimeOffset is compared; its offset
                    ' is dropped by .DateTime.
                    If _templateFileFactory.Create(localFilepath, copyImages).ShouldDownloadFromServer(item.LastModifiedDateTime.Value.DateTime) Then
                        filesToDownload.Add((item.DownloadUrl, localFilepath))
                    End If
                Next

                Return filesToDownload
            Catch ex As Exception
                Logger.LogError(ex)
                Throw
            End Try
        End Function

        Private Sub StartProgressMeter()
            _progressMeter?.Start(mConst.dmPlainCaption(), "Synchronizing Templates", False, _windowHandleProvider.GetWindowHandle(), True)
            Dim cancelableProgressMeter = TryCast(_progressMeter, ICancelableProgressMeter)
            If cancelableProgressMeter IsNot Nothing Then
                ' The handler is removed again in EndProgressMeter, so repeated syncs do not stack
                ' multiple cancel handlers on the same meter.
                AddHandler cancelableProgressMeter.OnCancelled, AddressOf DownloadingCancel
            End If

            ' A new source is needed for each run because a cancelled CancellationTokenSource
            ' cannot be reset.
            _cancellationTokenSource = New CancellationTokenSource()
        End Sub

        Private Sub UpdateSharePointDownloadsProgress(progressData As (Double, String))
            Logger.LogInfo($"{progressData.Item1}%: '{progressData.Item2}' downloaded.")
            ' VB's CType from Double to Byte rounds to the nearest integer, so 42.6 becomes 43. A
            ' value outside 0 to 255 would raise an OverflowException.
            Dim progressFraction As Byte = CType(progressData.Item1, Byte)
            _progressMeter.Update(Path.GetFileName(progressData.Item2), progressFraction)
        End Sub

        Private Sub EndProgressMeter()
            _progressMeter.Complete(False)
            Dim cancelableProgressMeter = TryCast(_progressMeter, ICancelableProgressMeter)
            If cancelableProgressMeter IsNot Nothing Then
                RemoveHandler cancelableProgressMeter.OnCancelled, AddressOf DownloadingCancel
            End If
            ' Disposed here, but the field keeps its reference until the next StartProgressMeter
            ' replaces it.
            _cancellationTokenSource?.Dispose()
        End Sub

        ''' <summary>
        ''' Raised by the progress meter's cancel event. Cancelling the token stops the delta fetch
        ''' and downloads that were given it, while UpdateTemplates reports the cancel separately
        ''' through IsCanceled.
        ''' </summary>
        Private Sub DownloadingCancel(ByVal sender As Object, ByVal args As EventArgs)
            _cancellationTokenSource?.Cancel()
        End Sub
    End Class
End Namespace
