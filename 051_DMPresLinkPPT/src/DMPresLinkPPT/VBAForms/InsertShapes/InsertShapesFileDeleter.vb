' Decides which locally cached images of a SharePoint-linked folder to remove, then deletes them.
' GetFilesToDelete works in one of two ways. On a full enumeration it looks for local files that
' have no server item. Otherwise it checks each non-folder delta item for deletion or rename. Both
' ways remove the matching entries from the passed imgList in place, so that list has to be saved
' separately if the change is to last. If the downloader's GetFilesToDownload has already replaced
' an entry with a renamed, newer server file, the old local file is no longer found here.
Imports System.Collections.Generic
Imports System.Linq
Imports EvtaTra.Utilities
Imports DMPresLinkPPT.Extensions
Imports DMPresLinkPPT.TemplateManagers.TemplateFiles
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
Imports System.IO.Abstractions

Namespace DMPresLinkPPT.VBAForms.InsertShapes
  Public Class InsertShapesFileDeleter
    Implements IInsertShapesFileDeleter

    Private ReadOnly _fileSystem As IFileSystem
    Private ReadOnly _linkedImageFolderMetadataService As ILinkedImageFolderMetadataService

    ''' <summary>
    ''' Lazy builds the one shared instance on first access to Instance, and its default mode makes
    ''' that creation thread-safe.
    ''' </summary>
    Private Shared ReadOnly LazyInstance As Lazy(Of InsertShapesFileDeleter) = New Lazy(Of InsertShapesFileDeleter)(Function() New InsertShapesFileDeleter())

    Public Shared ReadOnly Property Instance As InsertShapesFileDeleter
      Get
        Return LazyInstance.Value
      End Get
    End Property

    Private Sub New()
      Me.New(LinkedImageFolderMetadataService.Instance, New System.IO.Abstractions.FileSystem())
    End Sub

    Friend Sub New(linkedImageFolderMetadataService As ILinkedImageFolderMetadataService, fileSystem As IFileSystem)
      _linkedImageFolderMetadataService = linkedImageFolderMetadataService
      _fileSystem = fileSystem
    End Sub

    Public Function GetFilesToDelete(folderInformation As SharePointLinkedFolderInformation, templateDirDelta As TemplateDirDelta, imgList As ImageListXml) As IEnumerable(Of String) Implements IInsertShapesFileDeleter.GetFilesToDelete
      Dim filesToDelete As New List(Of String)
      ' When IsFullEnumeration is set, every local file missing from TemplateDirItems is deleted.
      ' Otherwise only the listed non-folder items are checked.
      If templateDirDelta.IsFullEnumeration Then
        filesToDelete = GetExtraneousLocalFiles(folderInformation, templateDirDelta, imgList).ToList()
      Else
        For Each delta In templateDirDelta.TemplateDirItems
          If Not delta.IsFolder Then
            HandleRemovedOrRenamedServerFile(folderInformation, imgList, delta, filesToDelete)
          End If
        Next
      End If

      Return filesToDelete
    End Function

    Private Function GetExtraneousLocalFiles(folderInformation As SharePointLinkedFolderInformation, templateDirDelta As TemplateDirDelta, imgList As ImageListXml) As IEnumerable(Of String)
      If folderInformation Is Nothing Then Throw New ArgumentNullException(NameOf(folderInformation))
      If templateDirDelta Is Nothing Then Throw New ArgumentNullException(NameOf(templateDirDelta))
      Dim extraneousFiles As New List(Of String)

      Dim folder = _linkedImageFolderMetadataService.GetLocalImageFolderPath(folderInformation)
      If Not _fileSystem.Directory.Exists(folder) Then Return extraneousFiles
      ' Only the top level is listed, so files in subfolders are never queued.
      Dim localFiles = _fileSystem.Directory.GetFiles(folder, "*", IO.SearchOption.TopDirectoryOnly)

      For Each localFilePath In localFiles
        Dim fileExistsInDriveItems = TemplateFileBase.ExistsInTemplateDirDriveItems(localFilePath, False, templateDirDelta.TemplateDirItems, folderInformation.FilePath, folder)

        If Not fileExistsInDriveItems Then
          extraneousFiles.Add(localFilePath)
          Dim strippedPathIgnoreCase = mDOM.oDMVBLib.iString.StripPath(localFilePath, "", False)
          ' The name returned by StripPath is compared with FileName, ignoring case, and every
          ' match is removed.
          imgList.Images.RemoveAll(Function(img) String.Equals(img.FileName, strippedPathIgnoreCase, StringComparison.OrdinalIgnoreCase))
        End If
      Next
      Return extraneousFiles
    End Function

    Private Sub HandleRemovedOrRenamedServerFile(folderInformation As SharePointLinkedFolderInformation, imgList As ImageListXml, templateDirDriveItem As TemplateDirDriveItem, filesToDelete As List(Of String))
      If folderInformation Is Nothing Then Throw New ArgumentNullException(NameOf(folderInformation))
      If imgList Is Nothing Then Throw New ArgumentNullException(NameOf(imgList))
      If templateDirDriveItem Is Nothing Then Throw New ArgumentNullException(NameOf(templateDirDriveItem))
      If filesToDelete Is Nothing Then Throw New ArgumentNullException(NameOf(filesToDelete))

      Dim fileName = templateDirDriveItem.GetUrlDecodedFileName()
      Dim imageInImageListXml = imgList.Images.Find(Function(img) String.Equals(img.Id, templateDirDriveItem.Id, StringComparison.OrdinalIgnoreCase))

      ' Entries are matched by Id, which is what lets a rename be detected. Example: the list
      ' holds Id X as a.png and the delta names X b.png, so the a.png path is queued and the entry
      ' is dropped. Ids not in the list are ignored.
      If imageInImageListXml IsNot Nothing _
          AndAlso (templateDirDriveItem.WasDeleted _
            OrElse Not String.Equals(imageInImageListXml.FileName,
                                     fileName, StringComparison.OrdinalIgnoreCase)) Then

        ' The stored name is used because it is the one on disk. This call throws if that name
        ' resolves outside the folder.
        Dim localFilePath = _linkedImageFolderMetadataService.GetLocalImageFilePath(folderInformation, imageInImageListXml.FileName)
        filesToDelete.Add(localFilePath)

        imgList.Images.RemoveAll(Function(img) String.Equals(img.Id, templateDirDriveItem.Id, StringComparison.OrdinalIgnoreCase))
      End If
    End Sub

    Public Sub DeleteFiles(filesToDelete As IEnumerable(Of String), progress As IProgress(Of (percentComplete As Double, imageFileName As String))) Implements IInsertShapesFileDeleter.DeleteFiles
      ' An array input is reused as it is, and Nothing becomes an empty array.
      Dim arrFilesToDelete = If(TryCast(filesToDelete, String()), If(filesToDelete?.ToArray, Array.Empty(Of String)()))
      Dim totalCount = arrFilesToDelete.Count
      For i = 0 To arrFilesToDelete.Length - 1
        DeleteFile(arrFilesToDelete(i))
        If progress IsNot Nothing Then
          ' totalCount is at least 1 inside the loop. With 4 files the reports are 25, 50, 75 and
          ' 100.
          progress.Report((percentComplete:=100.0 * (i + 1) / totalCount, arrFilesToDelete(i)))
        End If
      Next
    End Sub

    Private Sub DeleteFile(filePath As String)
      ' Missing files are skipped, and a failed delete is only logged, so the remaining files are
      ' still processed.
      If _fileSystem.File.Exists(filePath) Then
        Try
          _fileSystem.File.Delete(filePath)
        Catch ex As Exception
          Logger.LogError("Couldn't delete file in Insert Shapes", ex)
        End Try
      End If
    End Sub

  End Class
End Namespace
