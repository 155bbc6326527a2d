Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Web
Imports DMPresLinkPPT.Models
Imports BelreVo.Office.Productivity.Core.Clients.Downloads
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Exceptions
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
Imports EvtaTra.Utilities
Namespace DMPresLinkPPT.VBAForms.InsertShapes
Public Class InsertShapesDownloadManager
    Implements IInsertShapesDownloadManager
    Private ReadOnly _linkedImageFolderMetadataService As ILinkedImageFolderMetadataService
    Private ReadOnly _fileDownloader As IInsertShapesFileDownloader
    Private ReadOnly _fileDeleter As IInsertShapesFileDeleter
    ''' <summary>
    ''' ExecutionAndPublication ensures that, even under concurrent first access, only one instance
    ''' is ever created.
    ''' </summary>
    Private Shared ReadOnly LazyInstance As New Lazy(Of InsertShapesDownloadManager)(Function() New InsertShapesDownloadManager(), System.Threading.LazyThreadSafetyMode.ExecutionAndPublication)
    Public Shared ReadOnly Property Instance As InsertShapesDownloadManager
        Get
            Return LazyInstance.Value
        End Get
    End Property
    Private ReadOnly _sharePointDownloader As SharePointOnlineFilesDownloader
    Private ReadOnly _client As ISharePointOnlineClient

    Public Property ShowUpdateInsertShapesImagesPrompt As Boolean = True Implements IInsertShapesDownloadManager.ShowUpdateInsertShapesImagesPrompt

    Public Property PreviousDownloadFailed As Boolean = False Implements IInsertShapesDownloadManager.PreviousDownloadFailed

    Public Property FoldersFailedDuringDownload As New Dictionary(Of String, SharePointLinkedFolderInformation) Implements IInsertShapesDownloadManager.FoldersFailedDuringDownload

    ''' <summary>
    ''' Lets each collaborator be supplied from outside. The private constructor below is used only
    ''' by Instance.
    ''' </summary>
    Public Sub New(sharePointDownloader As SharePointOnlineFilesDownloader, client As ISharePointOnlineClient, linkedImageFolderMetadataService As ILinkedImageFolderMetadataService, insertShapesFileDownloader As IInsertShapesFileDownloader, insertShapesFileDeleter As IInsertShapesFileDeleter)
        _sharePointDownloader = sharePointDownloader
        _client = client
        _linkedImageFolderMetadataService = linkedImageFolderMetadataService
        _fileDownloader = insertShapesFileDownloader
        _fileDeleter = insertShapesFileDeleter
    End Sub

    Private Sub New()
        _sharePointDownloader = New SharePointOnlineFilesDownloader()
        _client = SharePointOnlineFactories.CreateSharePointOnlineClient()
        _linkedImageFolderMetadataService = LinkedImageFolderMetadataService.Instance
        _fileDownloader = InsertShapesFileDownloader.Instance
        _fileDeleter = InsertShapesFileDeleter.Instance
    End Sub

    Public Sub RemoveDownloadReplayProgress() Implements IInsertShapesDownloadManager.RemoveDownloadReplayProgress
        ' Does nothing when there is no downloader or progress source.
        _sharePointDownloader?.Progress?.Unsubscribe()
    End Sub

    Public Sub SetDownloadReplayProgress(progressIndicator As IProgress(Of (Double, String))) Implements IInsertShapesDownloadManager.SetDownloadReplayProgress
        _sharePointDownloader?.Progress?.Subscribe(progressIndicator)
    End Sub

    Public Async Function SyncSharePointFoldersAsync(sharePointFoldersToBeUpdated As IEnumerable(Of SharePointLinkedFolderInformation), progressIndicator As IProgress(Of (Double, String))) As Task(Of IEnumerable(Of String)) Implements IInsertShapesDownloadManager.SyncSharePointFoldersAsync
        ' Holds category names in processing order. Unlike the shared dictionary, this list covers
        ' only this call.
        Dim foldersFailed As New List(Of String)
        For Each folderInformation As SharePointLinkedFolderInformation In sharePointFoldersToBeUpdated
            Dim downloadSuccessful As Boolean = Await TrySyncFolderAsync(folderInformation, progressIndicator)
            If Not downloadSuccessful Then
                foldersFailed.Add(folderInformation.CategoryName)
            End If
        Next
        Return foldersFailed
    End Function

    Public Overridable Async Function TrySyncFolderAsync(folderInformation As SharePointLinkedFolderInformation, Optional progressIndicator As IProgress(Of (Double, String)) = Nothing) As Task(Of Boolean) Implements IInsertShapesDownloadManager.TrySyncFolderAsync
        Dim fileDownloadSuccess As Boolean = False
        Try
            ' Get mixed files delta of deleted files (to support moved file scenario) and files we need to download.
            ' the deleted and downloadable files will be separated.
            Dim templateDirDelta As TemplateDirDelta = Await GetPreparedTemplateDirDeltaAsync(folderInformation)
            ' If the delta is nothing then there was an un-retryable failure and we handle updating
            ' the failed download attempt here.
            If templateDirDelta Is Nothing Then
                TryAddFailedFolderDuringDownload(folderInformation)
                Return fileDownloadSuccess
            End If
            fileDownloadSuccess = Await TryDeleteAndDownloadFilesAsync(folderInformation, templateDirDelta, progressIndicator)
        Catch ex As SharePointOnlineAuthenticationCanceledException
            TryAddFailedFolderDuringDownload(folderInformation)
            Throw
        Catch ex As Exception
            Logger.LogError(ex)
            TryAddFailedFolderDuringDownload(folderInformation)
            fileDownloadSuccess = False
        End Try
        Return fileDownloadSuccess
    End Function

    Friend Shared Function ExcludeSubFolderItems(folderPath As String, delta As TemplateDirDelta) As TemplateDirDelta
        'Continuing to support the web decode of the url since it had accidentally made it into production.
        Dim filteredFilePath As String = HttpUtility.UrlDecode(folderPath)
        ' Both sides are URL-decoded and compared case-insensitively, for example
        ' "Sites/a/Pictures/" and "sites/a/pictures" match.
        filteredFilePath = filteredFilePath.TrimEnd("/"c) ' remove the trailing / to match result of file path from xml.
        Dim enumeratedItems As TemplateDirDriveItem() = delta.TemplateDirItems.Where(
            Function(item)
                ' Deleted items and items without a URL always pass the filter, so removals stay
                ' visible to the deleter even when their path cannot be matched.
                If item.WasDeleted OrElse String.IsNullOrWhiteSpace(item.FullUrl) Then
                    Return True
                End If
                Dim itemFilePath As String = HttpUtility.UrlDecode(item.FullUrl)
                Dim itemPath As String = Nothing
                ' A folder item is compared by its own path, which keeps the linked folder itself.
                ' A file is compared by its parent path, which drops files in subfolders.
                If item.IsFolder Then
                    itemPath = itemFilePath
                Else
                    mDOM.oDMVBLib.iString.SplitFullURL(itemFilePath, itemPath, Nothing)
                End If
                Return String.Equals(itemPath, filteredFilePath, StringComparison.OrdinalIgnoreCase)
            End Function) _
            .ToArray()
        ' Only the items are filtered. The drive id, delta token and full-enumeration flag are
        ' carried over unchanged.
        Return New TemplateDirDelta(delta.DriveId, delta.DeltaToken, delta.IsFullEnumeration, DirectCast(enumeratedItems, IReadOnlyCollection(Of TemplateDirDriveItem)))
    End Function

    ''' <summary>
    ''' Gathers the files to be deleted and downloaded for the folder. In 
    ''' the process, the Delta Token for the folder will be updated if the 
    ''' DeltaToken property is Null or an Empty String. This is required to 
    ''' handle changes to the folder.
    ''' </summary>
    ''' <param name="folderInformation"></param>
    ''' <returns>The TemplateDirDelta that may include a NextLink if not all items in the delta have been retrieved.</returns>
    Private Async Function GetPreparedTemplateDirDeltaAsync(folderInformation As SharePointLinkedFolderInformation) As Task(Of TemplateDirDelta)
        Dim templateDirDelta As TemplateDirDelta = Await GetTemplateDirDeltaAsync(folderInformation)
        'Determine if we received a null delta or the folder was deleted.
        If templateDirDelta Is Nothing Then
            Return Nothing
        End If
        'Filter subfolder files from the delta. Files in subfolder are not supported and should not
        'be added to the flat list or downloaded.
        templateDirDelta = ExcludeSubFolderItems(folderInformation.FilePath, templateDirDelta)
        Return templateDirDelta
    End Function

    Private Async Function GetTemplateDirDeltaAsync(folderInformation As SharePointLinkedFolderInformation) As Task(Of TemplateDirDelta)
        'Note: The folder already exists in OneDrive and Linked Folder. The only change is there is a new file or files in that folder.
        Try
            ' Only changes to files with these picture extensions are asked for.
            Return Await _client.GetTemplateDirDeltaAsync(folderInformation.DriveId, folderInformation.FolderId, folderInformation.DeltaToken, ".jpeg,.jpg,.wmf,.emf,.tiff,.tif,.bmp,.png,.gif")
        Catch ex As SharePointOnlineAuthenticationCanceledException
            Logger.LogInfo("SharePoint authentication cancelled by user.", ex)
            Throw
        Catch ex As Exception
            Logger.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes the files defined in the delta and attempts to download the files found in 
    ''' the delta.
    ''' </summary>
    ''' <param name="folderInformation"></param>
    ''' <param name="templateDirDelta"></param>
    ''' <param name="progressIndicator"></param>
    ''' <returns>Returns the delta download success.</returns>
    ''' <remarks>If the download fails the failed folder is added to our FailedFolders
    ''' list and our ShowUpdateInsertShapesImagesPrompt flag is updated.</remarks>
    Private Async Function TryDeleteAndDownloadFilesAsync(folderInformation As SharePointLinkedFolderInformation, templateDirDelta As TemplateDirDelta, progressIndicator As IProgress(Of (Double, String))) As Task(Of Boolean)
        Dim fileDownloadSuccess As Boolean = True
        Dim imgList As ImageListXml = _linkedImageFolderMetadataService.GetImageListInfo(_linkedImageFolderMetadataService.GetImageListXmlPath(folderInformation))
        ' A missing image list is treated as empty, so every file in the delta is checked against
        ' no existing entries.
        imgList = If(imgList, New ImageListXml())
        Dim deleteFiles As IEnumerable(Of String) = _fileDeleter.GetFilesToDelete(folderInformation, templateDirDelta, imgList)
        ' delete files before downloading files, just in case to reduce collision (same file name used)
        _fileDeleter.DeleteFiles(deleteFiles, progressIndicator)
        Dim downloadFiles As IEnumerable(Of (fullName As String, fullUrl As String)) = _fileDownloader.GetFilesToDownload(folderInformation, templateDirDelta, imgList)
        ' The list is built once so the files are not enumerated again, and a null result becomes
        ' an empty array.
        Dim filesToDownload As IEnumerable(Of (fullName As String, fullUrl As String)) = If(TryCast(downloadFiles, (fullName As String, fullUrl As String)()), If(downloadFiles?.ToArray(), Array.Empty(Of (fullName As String, fullUrl As String))()))
        ' With nothing to download the result stays True, so the metadata and the new token are
        ' still written.
        If filesToDownload.Any() Then
            fileDownloadSuccess = Await _fileDownloader.TryDownloadFilesAsync(filesToDownload, progressIndicator)
        End If
        ' Handle the result of the file downloads: update the metadata files or record the failed folder.
        HandleDownloadResult(folderInformation, imgList, templateDirDelta.DeltaToken, fileDownloadSuccess)
        Return fileDownloadSuccess
    End Function

    Private Sub HandleDownloadResult(folderInformation As SharePointLinkedFolderInformation, imgList As ImageListXml, deltaToken As String, isDownloadSuccessful As Boolean)
        If isDownloadSuccessful Then
            ' Update the Metadata files.
            _linkedImageFolderMetadataService.UpdateImgListXmlFile(folderInformation, imgList)
            _linkedImageFolderMetadataService.UpdateImageFilePathXmlFile(folderInformation, deltaToken)
        Else
            TryAddFailedFolderDuringDownload(folderInformation)
        End If
    End Sub

    ''' <summary>
    ''' Each call turns the update prompt back on, even if the folder is already recorded.
    ''' </summary>
    Private Sub TryAddFailedFolderDuringDownload(folderInformation As SharePointLinkedFolderInformation)
        ShowUpdateInsertShapesImagesPrompt = True
        ' Entries are keyed by CategoryName. When a name repeats, the first folder information is
        ' kept and later ones are ignored.
        If Not FoldersFailedDuringDownload.ContainsKey(folderInformation.CategoryName) Then
            FoldersFailedDuringDownload.Add(folderInformation.CategoryName, folderInformation)
        End If
    End Sub

End Class
End Namespace
