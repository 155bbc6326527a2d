Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports BrataRex
Imports BrataRex.InsertFormControls
Imports EvtaTra.Utilities
Imports DMUtilities.ModifierKeyState
Imports DMVBLibB
Imports DMVBLibB.iScreen
Imports DMVBLibB.Models
Imports DMVBLibB.mConst
Imports DMVBLibB.mDOM
Imports DMVBLibB.mPL
Imports DMVBLibB.mString
Imports DMVBLibB.mXDoc
Imports BelreVo.Interop.OfficeProgressMeter
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Exceptions
Imports BelreVo.Utilities.Atlas
Imports BelreVo.Utilities.OfficeProgressMeter
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports DMPresLinkPPT.VBAForms.InsertShapes
Imports Logger = EvtaTra.Utilities.Logger

Namespace DMPresLinkPPT
Partial Public Class fInsertShapes
    Inherits InsertionFormBase

    Public ReadOnly Property IsNotAdmin As Boolean
        Get
            Return Not oDMVBLib.iProduct.Admin
        End Get
    End Property

    ''' <summary>
    ''' Shows a new instance of the InsertShapes dialog
    ''' </summary>
    ''' <param name="vParentHandle"></param>
    ''' <remarks></remarks>
    Public Shared Sub ShowInsertShapes(ByVal vParentHandle As IntPtr)
        ShowInsertForm(InsertFromType.Shapes, vParentHandle)
    End Sub

    Public Cancel As Boolean
    Private ReadOnly _viewModel As fInsertShapesViewModel
    ''' <summary>
    ''' The leading space is there because this text is always appended after a sentence.
    ''' </summary>
    Private Const DefaultSharePointErrorMessage As String = " Reach out to your internal IT to ensure access to your SharePoint tenant. If the issue persists please contact Contoso support."
    Public NewShape As Microsoft.Office.Interop.PowerPoint.Shape

    Public Sub New(vParentHandle As IntPtr)
        MyBase.New(vParentHandle)

        ' This call is required by the designer.
        InitializeComponent()

        _viewModel = New fInsertShapesViewModel(InsertShapesDownloadManager.Instance, TemplateUpdatesPromptFactory.TemplateUpdatesPromptServiceInstance, LinkedImageFolderMetadataService.Instance)

        DataContext = _viewModel 'make our View's datacontext this particular instance of the viewmodel
        ' Runs after DataContext is set, so the launch command works against the bound view model.
        _viewModel.OnLaunchCommand.Execute(Nothing)
        gUndoText = ""
        gDidInitUndo = False

        ' Created on the UI thread, so reports from the shared download manager instance run on
        ' the UI thread and update this dialog's grid.
        Dim progress = New Progress(Of (Double, String))(AddressOf UpdateSharePointDownloadsProgressAndRefreshImagesInGrid)
        _viewModel.InsertShapesDownloadManager.SetDownloadReplayProgress(progress)

        AddHandler QAbtnSearch.Click, AddressOf QAbtnSearch_Click
        AddHandler QAtxtSearch.LostFocus, AddressOf QAtxtSearch_Leave
        AddHandler QAbtnUpdateNames.Click, AddressOf QAbtnUpdateNames_Click
        AddHandler QAbtnUpdateNames.LostFocus, AddressOf QAbtnUpdateNames_Leave
        AddHandler QAbtnPrevious.Click, AddressOf QAbtnPrevious_Click
        AddHandler QAbtnPrevious.LostFocus, AddressOf QAbtnPrevious_Leave
        AddHandler QAbtnNext.Click, AddressOf QAbtnNext_Click
        AddHandler QAbtnNext.LostFocus, AddressOf QAbtnNext_Leave
        AddHandler QAbtnInsert.LostFocus, AddressOf QAbtnInsert_Leave
        AddHandler QAbtnInsert.Click, AddressOf QAbtnInsert_Click
        AddHandler QAbtnClose.LostFocus, AddressOf QAbtnClose_Leave
    End Sub

    Private Sub fInsertShapes_OnLoaded(sender As Object, args As RoutedEventArgs) Handles Me.Loaded
        Init(oDMVBLib.iProduct.Admin)
        ' The redraw is queued at Loaded priority so it happens after Init and layout have
        ' completed.
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Loaded, Sub()
                                                                                       InvalidateVisual()
                                                                                   End Sub)
    End Sub

    ''' <summary>
    ''' Initialize gImageBoxes with two-way mapping between ImageBox and Form controls
    ''' </summary>
    ''' <remarks>
    ''' This method reduces coding effort in the Form by avoiding code to map two-way relationship
    ''' between ImageBox and Form controls (like in earlier VBA version where there were 16 instances
    ''' of all important controls in the Form. 
    ''' 
    ''' In the earlier VBA version stubs were created for receiving events for all of those 16 instances.
    ''' In the .NET function make a pass through and Add all of strongly typed controls.
    ''' [Future, it should be possible to add 16 instances of the ImageBox control dynamically.]
    ''' </remarks>
    Private Sub PopulateImageBoxesCollection()
        gImageBoxes = New ImageBoxCollection
        AddToListAndHookHandlers(QAImageBox0)
        AddToListAndHookHandlers(QAImageBox1)
        AddToListAndHookHandlers(QAImageBox2)
        AddToListAndHookHandlers(QAImageBox3)
        AddToListAndHookHandlers(QAImageBox4)
        AddToListAndHookHandlers(QAImageBox5)
        AddToListAndHookHandlers(QAImageBox6)
        AddToListAndHookHandlers(QAImageBox7)
        AddToListAndHookHandlers(QAImageBox8)
        AddToListAndHookHandlers(QAImageBox9)
        AddToListAndHookHandlers(QAImageBox10)
        AddToListAndHookHandlers(QAImageBox11)
        AddToListAndHookHandlers(QAImageBox12)
        AddToListAndHookHandlers(QAImageBox13)
        AddToListAndHookHandlers(QAImageBox14)
        AddToListAndHookHandlers(QAImageBox15)
    End Sub

    ''' <summary>
    ''' Clear all resources acquired to prevent memory leaks.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReleaseImageBoxAllocatedResources()
        Try
            If gImageBoxes Is Nothing Then Return

            For vIndex As Integer = gImageBoxes.Count - 1 To 0 Step -1
                Dim vImageBox As InsertImageBox = gImageBoxes(vIndex)
                Dim picPreview As System.Windows.Forms.PictureBox = vImageBox.GetPictureContainer()
                If picPreview IsNot Nothing Then
                    ' These must mirror the handlers added in AddToListAndHookHandlers, or the
                    ' picture boxes keep references to this form.
                    RemoveHandler picPreview.GotFocus, AddressOf picPreview_GotFocus
                    RemoveHandler picPreview.LostFocus, AddressOf picPreview_LostFocus
                    RemoveHandler picPreview.KeyDown, AddressOf picPreview_KeyDown
                    RemoveHandler picPreview.DoubleClick, AddressOf picPreview_DoubleClick
                    RemoveHandler picPreview.MouseDown, AddressOf picPreview_MouseDown
                    Dim mImage As System.Drawing.Image
                    mImage = vImageBox.GetImage()
                    ' Reset is called only for boxes that held an image. Boxes without one keep
                    ' their state until the collection is reset.
                    If mImage IsNot Nothing Then
                        mImage.Dispose()
                        vImageBox.Reset()
                    End If
                End If
            Next
            gImageBoxes.Reset()

            CType(gImageBoxes, List(Of InsertImageBox)).Clear()
            gImageBoxes = Nothing
        Catch ex As Exception
            Logger.LogError(ex)
        Finally
            ' Runs even when the release fails partway.
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Add InsertImageBox controls to the ImageBoxes collection (gImageBoxes)
    ''' </summary>
    ''' <param name="vImageBox">InsertImageBox control to be added in the list</param>
    ''' <remarks>This function provides the flexibility to add n number of ImageBoxes to the collection.</remarks>
    Private Sub AddToListAndHookHandlers(ByVal vImageBox As InsertImageBox)
        Try
            If gImageBoxes Is Nothing OrElse vImageBox Is Nothing Then Return

            Dim picPreview As System.Windows.Forms.PictureBox = vImageBox.GetPictureContainer()
            If picPreview Is Nothing Then Return

            AddHandler picPreview.GotFocus, AddressOf picPreview_GotFocus
            AddHandler picPreview.LostFocus, AddressOf picPreview_LostFocus
            AddHandler picPreview.KeyDown, AddressOf picPreview_KeyDown
            AddHandler picPreview.DoubleClick, AddressOf picPreview_DoubleClick
            AddHandler picPreview.MouseDown, AddressOf picPreview_MouseDown

            ' When hover previews are turned off, the popup is disabled on each box.
            If Not HoverPreviews() Then vImageBox.DisableHoverPopup()
            ' A box is added only after its handlers are hooked. A box without a picture container
            ' is skipped, so the collection can hold fewer than sixteen entries.
            CType(gImageBoxes, List(Of InsertImageBox)).Add(vImageBox)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Perform insertion of a selected shape
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub picPreview_DoubleClick()
        InsertShapeAndCloseDialog()
    End Sub

    ''' <summary>
    ''' Gets text of the currently selected item in the ComboBox.
    ''' </summary>
    ''' <returns>Text of the item in ComboBox or Nothing if no item is selected</returns>
    ''' <remarks></remarks>
    Private Function GetSelectedComboBoxItemText() As Object
        Return UIExtensions.GetItemString(QAcmbCategory, QAcmbCategory.SelectedIndex)
    End Function

    ''' <summary>
    ''' Enables/Disables paging buttons
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EnablePagingButtons()
        ' Pages are counted from 1, so Previous is disabled only on the first page.
        QAbtnPrevious.IsEnabled = (gActivePage <> 1)
        ' Next stays enabled while shapes remain beyond the current page of sixteen. With 40
        ' shapes, page 2 leaves 40 - 32 = 8 and enables it; page 3 leaves 40 - 48 = -8 and
        ' disables it.
        QAbtnNext.IsEnabled = gActiveShapes.Count - (gActivePage * 16) > 0

        'Enhancement to mark Empty image boxes for disposal.
        'Right now in UI we load maximum number of Images for every page with unfilled ImageBoxes maybe empty.
        'ImageBox controls remains loaded and Image associated with maybe leaking. 
        If Not QAbtnNext.IsEnabled Then ClearEmptyImageBoxesOnTimer()
    End Sub

    Private Sub ResetProgressAndStatusBars()
        'Initialize/Restore Progress and status bars
        RestoreProgressAndStatusBar()

        'Re-instate paging controls
        EnablePagingButtons()

        'If there are images in the imageboxes select the first one
        If gImageBoxes.Count > 0 Then SelectedIndices(0)

    End Sub

    ''' <summary>
    ''' Safely gets a <see cref="GraphicsInfo"/> and image caption based on the index.
    ''' </summary>
    ''' <param name="shapeIndex">Index of the image and caption to be retrieved</param>
    ''' <param name="rGraphicsInfo">The <see cref="GraphicsInfo"/> that is safe to use if the return is True.</param>
    ''' <param name="rImageCaption">The image caption that is safe to use if the return is True. Bad chars are already removed.</param>
    ''' <returns>Boolean indicator of if the <paramref name="rGraphicsInfo"/> and <paramref name="rImageCaption"/> can be used.</returns>
    Private Function TryGetGraphicsInfoAndImageCaptionByIndex(shapeIndex As Integer, <System.Runtime.InteropServices.Out> ByRef rGraphicsInfo As GraphicsInfo, <System.Runtime.InteropServices.Out> ByRef rImageCaption As String) As Boolean
        rGraphicsInfo = Nothing
        rImageCaption = Nothing
        ' gActiveShapes is a VB Collection and is 1-based, so grid slot 0 reads item 1. With 3
        ' shapes, index 3 asks for item 4 and returns False without touching the collection.
        If shapeIndex + 1 > gActiveShapes.Count Then Return False
        rGraphicsInfo = Me.gActiveShapes(shapeIndex + 1)
        If rGraphicsInfo Is Nothing Then Return False
        rImageCaption = ReplaceBadChars(rGraphicsInfo.Title)
        Logger.LogDebug("Replaced bad chars: " & rImageCaption)
        Return True
    End Function

    ''' <summary>
    ''' Replaces the image and caption in the grid for the passed in image box index, <see cref="GraphicsInfo"/> and image caption.
    ''' </summary>
    ''' <param name="imageBoxIndex">The index of the image box to replace.</param>
    ''' <param name="graphicsInfo">The <see cref="GraphicsInfo"/> to use when replacing the image in the image box.</param>
    ''' <param name="imageCaption">The image caption.  If empty or null, "Untitled" is set instead.</param>
    Private Sub ReplaceImageInGrid(imageBoxIndex As Integer, graphicsInfo As GraphicsInfo, imageCaption As String)
        ' imageBoxIndex must be a valid index into gImageBoxes.
        ReplacePicture(gImageBoxes(imageBoxIndex), graphicsInfo.FullPath)
        ' A null or empty caption shows as "<Untitled>".
        Dim imageCaptionString = If(Not String.IsNullOrEmpty(imageCaption), imageCaption, "<Untitled>")
        gImageBoxes(imageBoxIndex).ImageText = imageCaptionString
    End Sub

#Region "Event handlers"

    Private Sub QAcmbCategory_SelectedIndexChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles QAcmbCategory.SelectionChanged
        ' The search box is cleared so the new category is shown unfiltered.
        QAtxtSearch.Text = ""

        Try

            'Get unformatted folder name and add images from the image folder path to collection.
            'UnFriendly Name is the real Category name without any sanitization done on paths 
            Dim bHasEvents As Boolean
            Dim category As String
            category = UnfriendlyFolderName(CType(GetSelectedComboBoxItemText(), String))

            ' The failed-download prompt takes precedence over the update prompt. "All" counts as
            ' including every failed folder.
            If _viewModel.InsertShapesDownloadManager.FoldersFailedDuringDownload.Any _
                AndAlso (category = "All" OrElse _viewModel.InsertShapesDownloadManager.FoldersFailedDuringDownload.ContainsKey(category)) Then
                ShowPopUpAskingIfUserWantsSharePointFailedUpdates()
            ElseIf _viewModel.InsertShapesDownloadManager.ShowUpdateInsertShapesImagesPrompt _
                AndAlso _viewModel.SelectedFolderContainsSharePointLink(category, InsShapeCategories()) Then
                ' Insert Shapes add-in was updated, and current category contains links.
                ShowPopUpAskingIfUserWantsSharePointUpdates()
            End If

            ' Order matters here: load the category, sort it, fill the first page, then record the
            ' full set. Searches therefore start from the sorted list.
            PrepImages(Nothing)
            SortShapesIfNeeded()

            ' gEvents is forced on while the first page loads and then put back to its previous
            ' value.
            bHasEvents = gEvents
            gEvents = True

            'Initialize UI for pagination.
            RefreshImages(0, 15)
            shapeProgressBar.Value = 0
            DoEnabling(oDMVBLib.iProduct.Admin)

            gEvents = bHasEvents

            'Record full shape collection for quick searching later
            gActiveShapesFull = gActiveShapes
        Catch ex As Exception
            Log.[Error]("Error while changing category.", ex)
        Finally
            ' Runs even when the category change fails, so paging buttons and the status bar
            ' always match the current list.
            ResetProgressAndStatusBars()
        End Try
    End Sub

    Private Sub ShowPopUpAskingIfUserWantsSharePointUpdates()
        Dim promptText As String = "This category may contain updates, would you like to check for updates now?"
        If _viewModel.InsertShapesDownloadManager.PreviousDownloadFailed Then
            promptText = "Previous download failed. " & promptText
        End If

        ShowPopUpIfUserWantsSharePointUpdates(promptText)
    End Sub

    Private Sub ShowPopUpAskingIfUserWantsSharePointFailedUpdates()
        Dim categoriesFailed As List(Of String) = _viewModel.InsertShapesDownloadManager.FoldersFailedDuringDownload.Keys.Select(Function(x) x).ToList()
        Dim promptText As String = GetMessageForFailedFolders(categoriesFailed)

        ShowPopUpIfUserWantsSharePointUpdates(promptText)
    End Sub

    Private Sub ShowPopUpIfUserWantsSharePointUpdates(promptText As String)
        ' The returned task is not awaited, so the category change carries on with the local
        ' images while the sync runs. Progress reports then refresh the grid as folders arrive.
        If DMMsgBox("", promptText, MsgBoxStyle.YesNo, dmPlainCaption()) = MsgBoxResult.Yes Then
            LaunchSyncOfSharePointFoldersAsync()
        Else
            'User does not want to download the latest updates, don't ask again until they re-launch the add-in
            _viewModel.InsertShapesDownloadManager.ShowUpdateInsertShapesImagesPrompt = False
            _viewModel.InsertShapesDownloadManager.FoldersFailedDuringDownload.Clear()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Launches attempt to sync the local copies of the SharePoint images for all SharePoint linked folders that are implemented in this add-in.
    ''' Note, only change the UI focused items on the UI thread.
    ''' </summary>
    Private Async Function LaunchSyncOfSharePointFoldersAsync() As Task
        Try
            ' The failed list is emptied at the start of every attempt, so only folders from this
            ' run can be reported.
            _viewModel.InsertShapesDownloadManager.FoldersFailedDuringDownload.Clear()
            Dim categoriesToUpdate = _viewModel.GetSharePointLinkedCategoryFoldersToBeUpdated(InsShapeCategories())
            Dim foldersReportedAsFaileds As New List(Of String)
            Try
                'A Progress(Of T) captures the SynchronizationContext of the thread that creates it.
                'Creating it here, on the UI thread, makes every reported progress run on the UI thread.
                Dim progress = New Progress(Of (Double, String))(AddressOf UpdateSharePointDownloadsProgressAndRefreshImagesInGrid)

                'Start the operation and await the result while on the UI thread
                foldersReportedAsFaileds = CType(Await _viewModel.InsertShapesDownloadManager.SyncSharePointFoldersAsync(categoriesToUpdate, progress), List(Of String))
            Catch ex1 As SharePointOnlineAuthenticationCanceledException
                ' Cancelled authentication ends the attempt with no retry prompt. The Return still
                ' runs the outer Finally, so the bars are reset.
                DMMsgBox("", "Couldn't retrieve SharePoint authentication." & DefaultSharePointErrorMessage, MsgBoxStyle.OkOnly, dmPlainCaption())
                Logger.LogInfo("SharePoint authentication cancelled by user.", ex1)
                Return
            Catch exAll As Exception
                ' Any other exception marks the download as failed and tells the user. The Return
                ' still runs the outer Finally, so the bars are reset.
                Logger.LogError(exAll)
                _viewModel.InsertShapesDownloadManager.PreviousDownloadFailed = True
                DMMsgBox("", "Couldn't update the SharePoint categories." & DefaultSharePointErrorMessage, MsgBoxStyle.OkOnly, dmPlainCaption())
                Return
            End Try

            If foldersReportedAsFaileds.Count > 0 Then
                _viewModel.InsertShapesDownloadManager.PreviousDownloadFailed = True
                Dim failedDownloadMessage As String = GetMessageForFailedFolders(foldersReportedAsFaileds)
                If DMMsgBox("", failedDownloadMessage, MsgBoxStyle.YesNo, dmPlainCaption()) = MsgBoxResult.Yes Then
                    ' Each retry is a nested call with its own Finally, so the bars are reset once
                    ' per attempt. There is no limit while the user keeps answering Yes.
                    Await LaunchSyncOfSharePointFoldersAsync()
                End If
            Else
                _viewModel.InsertShapesDownloadManager.PreviousDownloadFailed = False
            End If
        Finally
            'Make sure the progress bar always hides at the end of the entire operation, whether successful or not.
            ResetProgressAndStatusBars()
        End Try
    End Function

    Private Shared Function GetMessageForFailedFolders(foldersFailedToDownload As IReadOnlyCollection(Of String)) As String
        ' For folders "A" and "B" the message starts "The Categories: A, B were unable to be
        ' updated." followed by the default SharePoint text and the retry question.
        Dim failedFoldersJoined = String.Join(", ", foldersFailedToDownload)
        Dim messageHead = $"The Categories: {failedFoldersJoined} were unable to be updated."
        Dim messageTail = DefaultSharePointErrorMessage
        Dim retryQuestion = " Would you like to retry updating category folders?"
        Return messageHead & messageTail & retryQuestion
    End Function

    ''' <summary>
    ''' Replaces the images in the grid with the images from either local or remote image folder from SharePoint
    ''' </summary>
    ''' <param name="value">
    ''' A Tuple holding both the progress percentage and the FolderName.  The progress bar and status bar are updated with them,
    ''' and both are reset once the percentage reaches 100.
    ''' </param>
    Private Sub UpdateSharePointDownloadsProgressAndRefreshImagesInGrid(value As (Double, String))
        ' CInt rounds to the nearest integer with halves going to even, so 99.6 and 99.5 both
        ' become 100 and trigger the reset below. The progress bar range is fixed at 0 to 100.
        Dim percentage As Integer = CInt(value.Item1)
        ' Queued at Background priority so input and rendering are handled before each progress
        ' update.
        Dispatcher.BeginInvoke(Sub()
                                   Try
                                       shapeProgressBar.Value = percentage
                                       ' Only the folder name is shown, with its path stripped.
                                       statusBarSource.Content = String.Format("{0}, [Download in progress]", DMVBLibB.mDOM.oString.StripPath(value.Item2, "", False))
                                       statusBarSource.Background = New SolidColorBrush(Colors.Yellow)
                                       If percentage = 100 Then
                                           ' At 100 the reset clears the status text set just
                                           ' above. The grid is still refreshed afterwards so the
                                           ' last downloaded images appear.
                                           ResetProgressAndStatusBars()
                                       End If
                                       RefreshDownloadedImagesInGrid()
                                   Catch ex As Exception
                                       Logger.LogError(Err.Description, ex)
                                   End Try
                               End Sub, System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    Private Sub RefreshDownloadedImagesInGrid()
        Try
            PrepareDownloadedImagesForGrid()
            ReplaceDownloadedImagesInGrid()

            'Record full shape collection for quick searching later
            gActiveShapesFull = gActiveShapes
        Catch exAll As Exception
            Logger.LogError("Error while adding downloaded image to UI.", exAll)
        End Try
    End Sub

    ''' <summary>
    ''' Gets all the shapes in the download folder and add to a Collection (gActiveShapes)
    ''' Copy the Collection to preserve original sort
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PrepareDownloadedImagesForGrid()
        Dim category = UnfriendlyFolderName(CType(GetSelectedComboBoxItemText(), String))
        Dim folderName = GetLocalImageFolderPathBySharePointCategory(category)
        Dim newActiveShapes As New Collection
        PopulateCollectionWithImages(newActiveShapes, folderName, category)
        ' A new Collection is assigned rather than the old one being cleared, so gActiveShapesFull
        ' from an earlier category change is not emptied.
        gActiveShapes = newActiveShapes
        ' The unsorted copy is taken from the freshly loaded folder order.
        gActiveShapesUnsorted = CopyCollection(gActiveShapes)
    End Sub

    Private Sub ReplaceDownloadedImagesInGrid()
        Dim graphicsInfo As GraphicsInfo
        Dim imageCaption As String
        Dim preSortedImageBoxIndex = 0
        ' This fills from the sixteen shapes of the active page. Slots fill in
        ' order and stop at the first missing shape.
        Dim pageOffset = Math.Max(gActivePage - 1, 0) * ShapesPerPage
        For originalActiveShapesIndex = 0 To 15
            If TryGetGraphicsInfoAndImageCaptionByIndex(pageOffset + originalActiveShapesIndex, graphicsInfo, imageCaption) Then
                ReplaceImageInGrid(preSortedImageBoxIndex, graphicsInfo, imageCaption)
                preSortedImageBoxIndex += 1
            Else
                Exit For
            End If
        Next
        'Since there are no more graphics info to replace the grid images with, then for all grid image boxes that we have not yet replaced use a new instance and mark for disposal
        For imageBoxIndex = preSortedImageBoxIndex To 15
            ResetImageBoxAndMarkForDisposal(gImageBoxes(imageBoxIndex))
        Next
    End Sub

    ''' <summary>
    ''' Gets the local image folder path from a SharePoint category
    ''' </summary>
    ''' <param name="category">The SharePoint category to use</param>
    ''' <returns>The local image folder path</returns>
    Private Shared Function GetLocalImageFolderPathBySharePointCategory(category As String) As String
        ' Only the category is supplied; the other arguments are left empty.
        Dim sharePointLinkedFolderInformation = New SharePointLinkedFolderInformation(Nothing, Nothing, Nothing, category, "")
        Return sharePointLinkedFolderInformation.GetLocalImageFolderPath()
    End Function

    Private Sub RestoreProgressAndStatusBar()
        'Set the progress bar to zero
        shapeProgressBar.Value = 0

        'Set the status bar to empty values
        statusBarSource.Content = ""
        statusBarSource.Background = New SolidColorBrush(Colors.White)

    End Sub


    ''' <summary>
    ''' Select particular indices based on modifier keys
    ''' </summary>
    ''' <param name="vIndex"></param>
    ''' <remarks></remarks>
    Private Sub SelectedIndices(vIndex As Integer)
        ' Both keys are tested first because either single-key test would also match when both are
        ' held.
        If IsShiftPressed() AndAlso IsControlPressed() Then
            SelectedIndices(vIndex, 3)
        ElseIf IsShiftPressed() Then
            SelectedIndices(vIndex, 1)
        ElseIf IsControlPressed() Then
            SelectedIndices(vIndex, 2)
        Else
            SelectedIndices(vIndex, 0)
        End If
    End Sub

    Private gSelectedIndex As Integer
    Private gSelectedIndices As New Collection
    Private gActivePage As Integer
    Private gActiveShapes As Collection ' This is required as a member variable for "Sort" to work properly
    Private gActiveShapesUnsorted As Collection
    Private gActiveShapesFull As Collection ' Keeps record of full collection prior to a search
    Private gUndoText As String
    Private gDidInitUndo As Boolean
    Private gEvents As Boolean


End Class

End Namespace
