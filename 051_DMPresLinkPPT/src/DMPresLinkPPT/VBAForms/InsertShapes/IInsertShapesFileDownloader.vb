Imports System.Collections.Generic
Imports System.Threading.Tasks

Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models


Namespace DMPresLinkPPT.VBAForms.InsertShapes
    Public Interface IInsertShapesFileDownloader
        ''' <summary>
        ''' Each returned element pairs a url with a localFilePath, which is the same tuple shape
        ''' that TryDownloadFilesAsync accepts, so this result can be passed to it directly.
        ''' </summary>
        Function GetFilesToDownload(folderInformation As SharePointLinkedFolderInformation, templateDirDelta As TemplateDirDelta, imgList As ImageListXml) As IEnumerable(Of (url As String, localFilePath As String))
        ''' <summary>
        ''' Success or failure comes back as a Boolean for the whole batch.
        ''' </summary>
        Function TryDownloadFilesAsync(filesToDownload As IEnumerable(Of (url As String, localFilePath As String)), progress As IProgress(Of (percentComplete As Double, imageFileName As String))) As Task(Of Boolean)
    End Interface
End Namespace
