' Path and metadata helpers for SharePoint-linked image folders. They locate the image list XML
' and the image file path XML, read both files, and update them after a sync. They also resolve
' local folder and image file paths, working either from folder information or from a category.
Namespace DMPresLinkPPT.VBAForms.InsertShapes
Public Interface ILinkedImageFolderMetadataService
    Sub UpdateImgListXmlFile(folderInformation As SharePointLinkedFolderInformation, imgList As ImageListXml)
    ''' <summary>
    ''' Records the delta token for the folder in that folder's image file path XML.
    ''' </summary>
    Sub UpdateImageFilePathXmlFile(folderInformation As SharePointLinkedFolderInformation, deltaToken As String)
    Function GetImageListInfo(imageListXmlPath As String) As ImageListXml
    Function GetImageFilePathXmlPath(folderInformation As SharePointLinkedFolderInformation) As String
    Function GetImageListXmlPath(folderInformation As SharePointLinkedFolderInformation) As String
    Function GetLocalImageFolderPath(folderInformation As SharePointLinkedFolderInformation) As String
    Function GetLocalImageFilePath(folderInformation As SharePointLinkedFolderInformation, fileName As String) As String
    ''' <summary>
    ''' Rebuilds the folder information from an image list XML path, which reverses the path lookups
    ''' above.
    ''' </summary>
    Function GetSharePointLinkedFolderXmlFileInfo(imageListXmlPath As String) As SharePointLinkedFolderInformation
    Function GetFullPathToImageFilePathXml(category As String) As String
    Function IsCategoryImageFolderType(category As String) As Boolean
    Function GetImageFolderFilePath(xmlFilePath As String) As String
End Interface
End Namespace
