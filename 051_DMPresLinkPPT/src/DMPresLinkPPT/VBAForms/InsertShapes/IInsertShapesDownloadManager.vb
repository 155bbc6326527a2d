' Syncs SharePoint-linked image folders for Insert Shapes. It tracks the state of the update
' prompt, whether the previous download failed, and which folders failed during download. Progress
' is reported as a Double paired with a String.
Imports System
Imports System.Collections.Generic
Imports System.Threading.Tasks

Namespace DMPresLinkPPT.VBAForms.InsertShapes
Public Interface IInsertShapesDownloadManager
    Property ShowUpdateInsertShapesImagesPrompt As Boolean
    Property PreviousDownloadFailed As Boolean
    Property FoldersFailedDuringDownload As Dictionary(Of String, SharePointLinkedFolderInformation)
    Function SyncSharePointFoldersAsync(sharePointFoldersToBeUpdated As IEnumerable(Of SharePointLinkedFolderInformation), progressIndicator As IProgress(Of (Double, String))) As Task(Of IEnumerable(Of String))
    ''' <summary>
    ''' The Boolean result reports whether this single folder synced, and the progress reporter is
    ''' optional.
    ''' </summary>
    Function TrySyncFolderAsync(folderInformation As SharePointLinkedFolderInformation, Optional progressIndicator As IProgress(Of (Double, String)) = Nothing) As Task(Of Boolean)
    Sub RemoveDownloadReplayProgress()
    Sub SetDownloadReplayProgress(progressIndicator As IProgress(Of (Double, String)))
End Interface
End Namespace
