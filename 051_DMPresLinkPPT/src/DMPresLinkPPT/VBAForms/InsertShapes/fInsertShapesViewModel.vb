' Backs the Insert Shapes form. It decides which image categories are linked to SharePoint and
' runs the template update prompt when the form launches. A category counts as linked when it is
' an image-folder category whose ImageFilePath.xml names a folder path that is a URL.
' GetSharePointLinkedCategoryFoldersToBeUpdated loads the stored folder information for each
' linked category and tags it with the category name. The download manager is only held and
' exposed here.
Imports EvtaTra.Utilities
Imports DMPresLinkPPT.Links
Imports DMPresLinkPPT.ViewModels

Namespace DMPresLinkPPT.VBAForms.InsertShapes
  Public Class fInsertShapesViewModel

    Private ReadOnly _templateUpdatesPromptService As ITemplateUpdatesPromptService
    Private ReadOnly _linkedImageFolderMetadataService As ILinkedImageFolderMetadataService

    Private _InsertShapesDownloadManager As IInsertShapesDownloadManager
    Private _OnLaunchCommand As Windows.Input.ICommand = New DMUtilities.RelayCommand(AddressOf OnLaunch, Nothing)

    Public ReadOnly Property InsertShapesDownloadManager As IInsertShapesDownloadManager
      Get
        Return Me._InsertShapesDownloadManager
      End Get
    End Property

    Public Sub New(insertShapesDownloadManager As IInsertShapesDownloadManager,
                   templateUpdatesPromptService As ITemplateUpdatesPromptService,
                   linkedImageFolderMetadataService As ILinkedImageFolderMetadataService)
      Me._templateUpdatesPromptService = templateUpdatesPromptService
      Me._InsertShapesDownloadManager = insertShapesDownloadManager
      Me._linkedImageFolderMetadataService = linkedImageFolderMetadataService
    End Sub

    Public ReadOnly Property OnLaunchCommand As Windows.Input.ICommand
      Get
        Return Me._OnLaunchCommand
      End Get
    End Property

    Public Function GetSharePointLinkedCategoryFoldersToBeUpdated(categories As Collection) As List(Of SharePointLinkedFolderInformation)
      Dim linkedFoldersToUpdate As New List(Of SharePointLinkedFolderInformation)
      For Each category As String In categories
        ' Each category is tried on its own. A failure is logged and that category is skipped, so
        ' the rest are still collected. Categories whose XML is missing are skipped as well.
        Try
          If IsCategoryFolderASharePointLink(category) Then
            Dim fullXmlPath = _linkedImageFolderMetadataService.GetFullPathToImageFilePathXml(category)
            Dim sharePointLinkedFolderInfo As SharePointLinkedFolderInformation = _linkedImageFolderMetadataService.GetSharePointLinkedFolderXmlFileInfo(fullXmlPath)
            If sharePointLinkedFolderInfo IsNot Nothing Then
              ' CategoryName comes from the category being iterated, not from the XML.
              sharePointLinkedFolderInfo.CategoryName = category
              linkedFoldersToUpdate.Add(sharePointLinkedFolderInfo)
            End If
          End If
        Catch ex As Exception
          Logger.LogError(ex.Message, ex)
        End Try
      Next

      Return linkedFoldersToUpdate
    End Function

    Public Function SelectedFolderContainsSharePointLink(selectedCategory As String, categories As Collection) As Boolean
      ' The selection All, matched ignoring case, counts as linked if any category is. The loop
      ' stops at the first linked one.
      If String.Equals(selectedCategory, "All", StringComparison.OrdinalIgnoreCase) Then
        For Each category As String In categories
          If IsCategoryFolderASharePointLink(category) Then Return True
        Next
        Return False
      End If

      Return IsCategoryFolderASharePointLink(selectedCategory)
    End Function

    Private Function IsCategoryFolderASharePointLink(category As String) As Boolean
      If _linkedImageFolderMetadataService.IsCategoryImageFolderType(category) Then
        Dim imageFilePathXml = _linkedImageFolderMetadataService.GetFullPathToImageFilePathXml(category)
        ' PathIsURL decides whether the stored folder path is a URL rather than a local path.
        Return DMUtilities.Win.PathIsURL(_linkedImageFolderMetadataService.GetImageFolderFilePath(imageFilePathXml))
      Else
        Return False
      End If
    End Function

    Private Sub OnLaunch()
      Try
        ' Errors from the prompt are logged rather than raised, so they never surface from the
        ' launch command.
        Me._templateUpdatesPromptService.PromptForTemplateUpdates(True)
      Catch ex As Exception
        Logger.LogError(ex)
      End Try
    End Sub

  End Class
End Namespace
