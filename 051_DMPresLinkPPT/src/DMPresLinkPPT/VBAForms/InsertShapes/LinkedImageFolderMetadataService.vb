' Resolves the file-system locations and XML metadata of SharePoint-linked image folders. Most
' members forward to SharePointLinkedFolderInformation helpers, mPPTDLL or DMUtilities.XmlHelper.
' GetLocalImageFilePath has its own logic, which keeps image names inside the local folder. The
' read methods return Nothing when the XML file is absent, and the write methods serialise the
' passed object to its path. One lazily created instance is shared through Instance.
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports DMPresLinkPPT.Links

Namespace DMPresLinkPPT.VBAForms.InsertShapes
  <ExcludeFromCodeCoverage()>
  Public Class LinkedImageFolderMetadataService
    Implements ILinkedImageFolderMetadataService

    Private Shared ReadOnly LazyInstance As Lazy(Of LinkedImageFolderMetadataService) = New Lazy(Of LinkedImageFolderMetadataService)(Function() New LinkedImageFolderMetadataService())

    Public Shared ReadOnly Property Instance As LinkedImageFolderMetadataService
      Get
        Return LazyInstance.Value
      End Get
    End Property

    Private Sub New()
    End Sub

    Public Function GetImageListXmlPath(folderInformation As SharePointLinkedFolderInformation) As String Implements ILinkedImageFolderMetadataService.GetImageListXmlPath
      Return folderInformation.GetImageListXmlPath
    End Function

    Public Function GetImageFilePathXmlPath(folderInformation As SharePointLinkedFolderInformation) As String Implements ILinkedImageFolderMetadataService.GetImageFilePathXmlPath
      Return folderInformation.GetImageFilePathXmlPath
    End Function

    Public Function GetLocalImageFolderPath(folderInformation As SharePointLinkedFolderInformation) As String Implements ILinkedImageFolderMetadataService.GetLocalImageFolderPath
      Return folderInformation.GetLocalImageFolderPath
    End Function

    Public Function GetLocalImageFilePath(folderInformation As SharePointLinkedFolderInformation, fileName As String) As String Implements ILinkedImageFolderMetadataService.GetLocalImageFilePath
      Dim folder = GetLocalImageFolderPath(folderInformation)
      Dim filePath = Path.Combine(folder, fileName)
      ' An empty folder falls back to the current directory. The trailing separator stops a
      ' sibling such as C:\T\Img2 from passing a prefix check against C:\T\Img.
      Dim folderFullPath = Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
      If Not folderFullPath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then folderFullPath &= Path.DirectorySeparatorChar
      ' Example: folder C:\T\Img with file name ..\x.png resolves to C:\T\x.png, which lacks the
      ' C:\T\Img\ prefix, so an ArgumentException is thrown. A plain a.png passes. The combined
      ' path is returned, not the normalised one.
      If Not Path.GetFullPath(filePath).StartsWith(folderFullPath, StringComparison.OrdinalIgnoreCase) Then
        Throw New ArgumentException("The image file name does not resolve to a path inside the local image folder.", NameOf(fileName))
      End If
      Return filePath
    End Function

    Public Sub UpdateImgListXmlFile(folderInformation As SharePointLinkedFolderInformation, imgList As ImageListXml) Implements ILinkedImageFolderMetadataService.UpdateImgListXmlFile
      DMUtilities.XmlHelper.ToXmlFile(Of ImageListXml)(imgList, GetImageListXmlPath(folderInformation))
    End Sub

    Public Sub UpdateImageFilePathXmlFile(folderInformation As SharePointLinkedFolderInformation, deltaToken As String) Implements ILinkedImageFolderMetadataService.UpdateImageFilePathXmlFile
      ' DeltaToken is set on the caller's own object before writing, so the caller also sees the
      ' new token.
      folderInformation.DeltaToken = deltaToken
      DMUtilities.XmlHelper.ToXmlFile(Of SharePointLinkedFolderInformation)(folderInformation, GetImageFilePathXmlPath(folderInformation))
    End Sub

    Public Function GetImageListInfo(imageListXmlPath As String) As ImageListXml Implements ILinkedImageFolderMetadataService.GetImageListInfo
      ' A missing file yields Nothing rather than an exception, so callers must check for it.
      If Not File.Exists(imageListXmlPath) Then Return Nothing
      Return DMUtilities.XmlHelper.GetXmlFileInfo(Of ImageListXml)(imageListXmlPath)
    End Function

    Public Function GetSharePointLinkedFolderXmlFileInfo(imageListXmlPath As String) As SharePointLinkedFolderInformation Implements ILinkedImageFolderMetadataService.GetSharePointLinkedFolderXmlFileInfo
      If Not File.Exists(imageListXmlPath) Then Return Nothing
      Return DMUtilities.XmlHelper.GetXmlFileInfo(Of SharePointLinkedFolderInformation)(imageListXmlPath)
    End Function

    Public Function GetFullPathToImageFilePathXml(category As String) As String Implements ILinkedImageFolderMetadataService.GetFullPathToImageFilePathXml
      ' Produces <template folder>\Categories\<UnfriendlyFolderName(category)>\ImageFilePath.xml.
      Return Path.Combine(mDOM.Template.FolderPath, "Categories", mPPTDLL.UnfriendlyFolderName(category), "ImageFilePath.xml")
    End Function

    Public Function IsCategoryImageFolderType(category As String) As Boolean Implements ILinkedImageFolderMetadataService.IsCategoryImageFolderType
      Return mPPTDLL.IsCategoryImageFolderType(category)
    End Function

    Public Function GetImageFolderFilePath(xmlFilePath As String) As String Implements ILinkedImageFolderMetadataService.GetImageFolderFilePath
      Return mPPTDLL.GetImageFolderFilePath(xmlFilePath)
    End Function

  End Class
End Namespace
