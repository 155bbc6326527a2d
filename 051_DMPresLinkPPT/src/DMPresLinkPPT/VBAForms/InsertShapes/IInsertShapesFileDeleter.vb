' Removes files in two steps. GetFilesToDelete works out the file names from the folder, the
' directory delta and the image list. DeleteFiles then removes them while reporting percent
' complete and the current image file name.
Imports System.Collections.Generic
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models

Namespace DMPresLinkPPT.VBAForms.InsertShapes
Public Interface IInsertShapesFileDeleter
    Function GetFilesToDelete(folderInformation As SharePointLinkedFolderInformation, templateDirDelta As TemplateDirDelta, imgList As ImageListXml) As IEnumerable(Of String)
    Sub DeleteFiles(filesToDelete As IEnumerable(Of String), progress As IProgress(Of (percentComplete As Double, imageFileName As String)))
End Interface
End Namespace
