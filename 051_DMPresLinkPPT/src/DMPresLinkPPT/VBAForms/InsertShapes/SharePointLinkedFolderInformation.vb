' Holds one linked folder's file path, drive and folder ids, delta token and category name as an
' XML-serializable record, and builds the category's XML and image paths from the template
' folders.
Option Explicit On

Imports System.IO
Imports System.Xml.Serialization

Namespace DMPresLinkPPT.VBAForms.InsertShapes
<XmlRoot("SharePointLinkedFolderInformation")>
Public Class SharePointLinkedFolderInformation
    <XmlElement("FilePath")>
    Public Property FilePath As String
    <XmlElement("DriveId")>
    Public Property DriveId As String
    <XmlElement("FolderId")>
    Public Property FolderId As String
    <XmlElement("DeltaToken")>
    Public Property DeltaToken As String
    ''' <summary>
    ''' With no attribute, XmlSerializer still writes this property as an element named
    ''' CategoryName.
    ''' </summary>
    Public Property CategoryName As String

    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor, and the empty defaults mean Equals
    ''' compares empty strings rather than Nothing.
    ''' </summary>
    Public Sub New()
        FilePath = String.Empty
        DriveId = String.Empty
        FolderId = String.Empty
        DeltaToken = String.Empty
        CategoryName = String.Empty
    End Sub

    Public Sub New(path As String, driveId As String, folderId As String, categoryName As String, Optional deltaToken As String = "")
        Me.FilePath = path
        Me.DriveId = driveId
        Me.FolderId = folderId
        Me.DeltaToken = deltaToken
        Me.CategoryName = categoryName
    End Sub

    Public Function GetImageFilePathXmlPath() As String
        ' For CategoryName "Icons" this gives FolderPath\Categories\Icons\ImageFilePath.xml.
        Return Path.Combine(mDOM.Template.FolderPath, "Categories", CategoryName, "ImageFilePath.xml")
    End Function

    Public Function GetLocalImageFolderPath() As String
        Return Path.Combine(mDOM.Template.ImagesRootPath, "Shapes", CategoryName)
    End Function

    Public Function GetImageListXmlPath() As String
        ' Returns the folder from GetLocalImageFolderPath plus ImgList.xml, so the two must keep
        ' the same base path.
        Return Path.Combine(mDOM.Template.ImagesRootPath, "Shapes", CategoryName, "ImgList.xml")
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As SharePointLinkedFolderInformation

        other = TryCast(obj, SharePointLinkedFolderInformation)
        If (other Is Nothing) Then Return False

        ' Compares all five fields ordinally and case-sensitively.
        Return String.Equals(Me.FilePath, other.FilePath) AndAlso
               String.Equals(Me.DriveId, other.DriveId) AndAlso
               String.Equals(Me.FolderId, other.FolderId) AndAlso
               String.Equals(Me.DeltaToken, other.DeltaToken) AndAlso
               String.Equals(Me.CategoryName, other.CategoryName)
    End Function

End Class
End Namespace
