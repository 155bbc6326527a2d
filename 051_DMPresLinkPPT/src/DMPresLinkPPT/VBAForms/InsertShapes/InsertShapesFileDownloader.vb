' Works out which server images in a linked folder need downloading, then hands them to a
' SharePoint downloader. GetFilesToDownload keeps only live, non-folder items that have a URL. For
' each item that is new or newer than the stored copy, it queues the download URL and target path
' and updates imgList in place with the server's name, Id and timestamp. The list therefore
' describes the state after the download before any download runs. TryDownloadFilesAsync performs
' the queued downloads and reports success as a Boolean.
Imports System.Threading
Imports EvtaTra.Utilities
Imports DMPresLinkPPT.Extensions
Imports BelreVo.Office.Productivity.Core.Clients.Downloads
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models

Namespace DMPresLinkPPT.VBAForms.InsertShapes
  Public Class InsertShapesFileDownloader
    Implements IInsertShapesFileDownloader

    Private ReadOnly _linkedImageFolderMetadataService As ILinkedImageFolderMetadataService
    Private ReadOnly _sharePointFileDownloader As IAsyncSharePointOnlineFilesDownloader

    Private Shared ReadOnly LazyInstance As Lazy(Of InsertShapesFileDownloader) = New Lazy(Of InsertShapesFileDownloader)(Function() New InsertShapesFileDownloader())

    Public Shared ReadOnly Property Instance As InsertShapesFileDownloader
      Get
        Return LazyInstance.Value
      End Get
    End Property

    Private Sub New()
      Me.New(LinkedImageFolderMetadataService.Instance, New SharePointOnlineFilesDownloader())
    End Sub

    Friend Sub New(linkedImageFolderMetadataService As ILinkedImageFolderMetadataService, sharePointFileDownloader As IAsyncSharePointOnlineFilesDownloader)
      _linkedImageFolderMetadataService = linkedImageFolderMetadataService
      _sharePointFileDownloader = sharePointFileDownloader
    End Sub

    Public Function GetFilesToDownload(folderInformation As SharePointLinkedFolderInformation, templateDirDelta As TemplateDirDelta, imgList As ImageListXml) As IEnumerable(Of (url As String, localFilePath As String)) Implements IInsertShapesFileDownloader.GetFilesToDownload
      Dim filesToDownload As New List(Of (url As String, localFilePath As String))
      For Each delta In templateDirDelta.TemplateDirItems
        ' Folders, deleted items and items with a blank FullUrl are never queued.
        If Not delta.IsFolder AndAlso Not delta.WasDeleted AndAlso Not String.IsNullOrWhiteSpace(delta.FullUrl) Then
          HandleMoreRecentServerFile(folderInformation, imgList, delta, filesToDownload)
        End If
      Next

      Return filesToDownload
    End Function

    Private Sub HandleMoreRecentServerFile(folderInformation As SharePointLinkedFolderInformation, imgList As ImageListXml, templateDirDriveItem As TemplateDirDriveItem, filesToDownload As List(Of (url As String, localFilePath As String)))
      If folderInformation Is Nothing Then Throw New ArgumentNullException(NameOf(folderInformation))
      If imgList Is Nothing Then Throw New ArgumentNullException(NameOf(imgList))
      If templateDirDriveItem Is Nothing Then Throw New ArgumentNullException(NameOf(templateDirDriveItem))
      If filesToDownload Is Nothing Then Throw New ArgumentNullException(NameOf(filesToDownload))

      Dim fileName = templateDirDriveItem.GetUrlDecodedFileName()
      Dim imageInImageListXml = imgList.Images.Find(Function(img) String.Equals(img.Id, templateDirDriveItem.Id, StringComparison.OrdinalIgnoreCase))

      ' DateTimeOffset.Compare compares instants. A stored 10:00+00:00 against a server
      ' 11:00+01:00 gives 0, so nothing is downloaded, while a server 10:05+00:00 gives 1.
      ' LastModifiedDateTime must hold a value, because .Value on an empty Nullable throws.
      If imageInImageListXml Is Nothing OrElse DateTimeOffset.Compare(templateDirDriveItem.LastModifiedDateTime.Value, imageInImageListXml.LastModifiedDateTime) > 0 Then
        Dim localFilePath = _linkedImageFolderMetadataService.GetLocalImageFilePath(folderInformation, fileName)
        filesToDownload.Add((url:=templateDirDriveItem.DownloadUrl, localFilePath:=localFilePath))

        ' Removing and then adding replaces the entry for this Id, and records the decoded name
        ' the file is saved under.
        imgList.Images.RemoveAll(Function(img) String.Equals(img.Id, templateDirDriveItem.Id, StringComparison.OrdinalIgnoreCase))

        imgList.Images.Add(New ImageListXml.Image(fileName, templateDirDriveItem.Id, templateDirDriveItem.LastModifiedDateTime.Value))
      End If
    End Sub

    Public Async Function TryDownloadFilesAsync(filesToDownload As IEnumerable(Of (url As String, localFilePath As String)), progress As IProgress(Of (percentComplete As Double, imageFileName As String))) As Task(Of Boolean) Implements IInsertShapesFileDownloader.TryDownloadFilesAsync
      Try
        ' No cancellation is possible. Any exception is logged and reported as False instead of
        ' being thrown.
        Return Await _sharePointFileDownloader.DownloadSharePointFilesAsync(filesToDownload, progress, CancellationToken.None)
      Catch ex As Exception
        Logger.LogError(ex)
      End Try
      Return False
    End Function

  End Class
End Namespace
