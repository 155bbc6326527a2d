' Code-behind for a WPF window that lists presentations from virtual folders, turns their slides
' into thumbnail entries and lets the user pick slides to insert. On load the form must initialise
' or it closes. PrepImages builds the file list and the sorted slide collection for the chosen
' category, opening presentations as needed and advancing a progress bar. Fifteen image boxes are
' registered in a shared collection whose handlers turn clicks, with any held modifier keys, into
' selection changes. ReleaseImageBoxAllocatedResources undoes that registration. A disposable
' helper temporarily sets the flag that tells list box change handling to stop.
#Region "Imports"

Imports System.Windows.Input
Imports DMPresLinkPPT
Imports EvtaTra.Utilities
Imports UIExtensions

#End Region

Namespace DMPresLinkPPT
Partial Public Class fInsertSlides

    Inherits InsertionFormBase

#Region "Declarations"

    ''' <summary>
    ''' Holds the search box text captured by FilterSlidesFromQuery before the file list handler is
    ''' re-run.
    ''' </summary>
    Private gLastSearchTerm As String

    Private gActiveSlidesFull As Collection
    Private gActiveSlides As Collection
    Private gSelectedSlides As Collection
    Private gVirtualFolders As List(Of cVirtualFolder)
    Private gActivePage As Integer
    Private gSelectedIndex As Integer
    Private gSelectedIndices As Collection
    Private gEvents As Boolean 'True when events are properly turned on
    Private gUndoText As String
    Private gDidInitUndo As Boolean

    ''' <summary>
    ''' Toggled through ListBoxChangedEventDisabler, which saves the previous value and restores it
    ''' on dispose, so nested uses keep the outer setting.
    ''' </summary>
    Private gStopListBoxChangedOperation As Boolean

    'Set to true while processing the SelectedIndexChanged event of the filter listbox

    Private searchEnterCommand As ICommand

    Private ReadOnly _viewModel As fInsertSlidesViewModel

#End Region

#Region "Properties"

    ''' <summary>
    ''' Created on first read and cached, so every binding gets the same command instance, which
    ''' runs FilterSlidesFromQuery.
    ''' </summary>
    Public ReadOnly Property SearchCommand As ICommand
        Get
            If searchEnterCommand Is Nothing Then
                searchEnterCommand = New DMUtilities.RelayCommand(AddressOf FilterSlidesFromQuery, Nothing)
            End If
            Return searchEnterCommand
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Delegates to the shared base-class entry point with the slides insertion type and the parent
    ''' window handle.
    ''' </summary>
    Public Shared Sub ShowInsertSlides(ByVal vParentHandle As IntPtr)


        ShowInsertForm(InsertFromType.Slides, vParentHandle)

    End Sub

    Private Sub fInsertSlides_OnLoaded(ByVal sender As Object, ByVal args As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Initialisation runs for the Admin product; on failure the user sees a message and the
        ' window closes before any slide loading can happen.
        If Not Init(mDOM.oDMVBLib.iProduct.Admin) Then
            DMVBLibB.iScreen.DMMsgBox("", "Init failed", MsgBoxStyle.OkOnly, "", Nothing, 0UI)
            Me.Close()
            Return
        End If

    End Sub

    Private Sub BrowseSharePointOnline()
        BrowseFilesAndLoadSlides(DMLinkLib.BrowseFiles.BrowseOption.SharePointOnline)
    End Sub

    Private Sub BrowseLocalDrive()
        BrowseFilesAndLoadSlides(DMLinkLib.BrowseFiles.BrowseOption.LocalDrive)
    End Sub

    ''' <summary>
    ''' Builds a fresh collection and registers the fifteen on-page boxes in order, so a box's
    ''' position in the collection is its index, 0 through 14, which the mouse handlers look up from
    ''' the event sender.
    ''' </summary>
    Private Sub PopulateImageBoxesCollection()

        gImageBoxes = New BrataRex.InsertFormControls.ImageBoxCollection()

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

    End Sub

    ''' <summary>
    ''' Mirror of AddToListAndHookHandlers: the same four handlers must be removed with the same
    ''' delegate targets or the controls stay attached to this form.
    ''' </summary>
    Private Sub ReleaseImageBoxAllocatedResources()

        Try
            'Release the resources allocated to all image boxes, for all pages.
            If gImageBoxes Is Nothing Then Exit Sub

            ' Boxes are only ever added when they have a picture container, so the Nothing check
            ' below matches what AddToListAndHookHandlers accepted.
            For i As Integer = gImageBoxes.Count - 1 To 0 Step -1
                Dim vCurrentImageBox As BrataRex.InsertFormControls.InsertImageBox = gImageBoxes(i)
                Dim vImagePictureBox As System.Windows.Forms.PictureBox = vCurrentImageBox.GetPictureContainer

                If vImagePictureBox IsNot Nothing Then

                    Dim vOnImageBoxlTextBox As System.Windows.Controls.TextBox = vCurrentImageBox.GetTextBox

                    RemoveHandler vImagePictureBox.MouseDown, AddressOf ImageBoxes_MouseDown
                    RemoveHandler vOnImageBoxlTextBox.PreviewMouseDown, AddressOf TextBoxes_PreviewMouseDown
                    RemoveHandler vImagePictureBox.KeyUp, AddressOf ImageBoxes_KeyUp
                    RemoveHandler vImagePictureBox.GotFocus, AddressOf ImageBox_GotKeyboardFocus

                    Dim vCurrentImage As System.Drawing.Image = vCurrentImageBox.GetImage
                    If vCurrentImage IsNot Nothing Then
                        vCurrentImage.Dispose()
                        vCurrentImageBox.Reset()
                    End If

                End If
            Next

            gImageBoxes.Reset()
            gImageBoxes.Clear()
            ' After this, AddToListAndHookHandlers exits early until PopulateImageBoxesCollection
            ' creates a new collection.
            gImageBoxes = Nothing
        Catch ex As Exception
            Logger.LogError(ex)
        Finally
            ' The Finally block also runs when Exit Sub leaves early because the collection is
            ' already Nothing.
            GC.Collect()
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing if the collection has not been created yet or the box has no picture container,
    ''' so such a box is never indexed.
    ''' </summary>
    Private Sub AddToListAndHookHandlers(ByVal vImageBox As BrataRex.InsertFormControls.InsertImageBox)

        Try

            'Add a new image+text PictureBox to the collection
            If gImageBoxes Is Nothing OrElse vImageBox Is Nothing Then Exit Sub

            Dim vImagePictureBox As System.Windows.Forms.PictureBox = vImageBox.GetPictureContainer
            If vImagePictureBox Is Nothing Then Exit Sub
            Dim vTextBox As System.Windows.Controls.TextBox = vImageBox.GetTextBox

            'Removing or adding handlers: why implementing the VB.Net WithEvents code in VBA made it so complicated...
            AddHandler vImagePictureBox.MouseDown, AddressOf ImageBoxes_MouseDown
            AddHandler vTextBox.PreviewMouseDown, AddressOf TextBoxes_PreviewMouseDown
            AddHandler vImagePictureBox.KeyUp, AddressOf ImageBoxes_KeyUp
            AddHandler vImagePictureBox.GotFocus, AddressOf ImageBox_GotKeyboardFocus

            ' When hover previews are turned off, each box's popup is disabled at registration
            ' time.
            If Not HoverPreviews() Then
                vImageBox.DisableHoverPopup()
            End If

            gImageBoxes.Add(vImageBox)

        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Has no declared return type, so it returns Object through late binding of the item's
    ''' Content; a SelectedIndex of -1 raises an exception that callers catch and log.
    ''' </summary>
    Private Function GetSelectedComboBoxItemText()

        Return QAcmbCategory.Items(QAcmbCategory.SelectedIndex).Content

    End Function

    ''' <summary>
    ''' Picks the default state of the create-link checkbox from the LinkByDefault setting of the
    ''' folder the selection belongs to.
    ''' </summary>
    Private Sub SetLinkCheckBox()
        'Option must be defaulted according to virtual folder properties
        Try

            Dim vCategory As String = FriendlyFolderName(GetSelectedComboBoxItemText())
            Dim vLinkByDefault As Boolean

            ' For "All", the folder is found by a case-insensitive substring match of the selected
            ' list text against each file path, and the first hit wins; with no hit the box is
            ' unchecked. Example: entry "Deck" matches "C:\x\MyDeck.pptx".
            If vCategory = "All" Then
                Dim vFileName As String = GetItemString(QAlstFilesDisplayed, QAlstFilesDisplayed.SelectedIndex)
                Dim vFound As Boolean
                For Each vVF In gVirtualFolders
                    For Each vFile In vVF.Files
                        If InStr(1, vFile, vFileName, vbTextCompare) > 0 Then
                            vLinkByDefault = vVF.LinkByDefault
                            vFound = True
                            Exit For
                        End If
                    Next
                    If vFound Then Exit For
                Next

            Else
                ' With no folder of that name vVF is Nothing, the next line throws, the error is
                ' logged and the checkbox keeps its previous state.
                Dim vVF = gVirtualFolders.FirstOrDefault(Function(f) String.Equals(f.FolderName, vCategory, StringComparison.OrdinalIgnoreCase))
                vLinkByDefault = vVF.LinkByDefault
            End If


            QAchkboxCreateLink.IsChecked = vLinkByDefault

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(Err.Description, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the displayed file list and the slide collection for the selected category, or for
    ''' every category when "All" is chosen.
    ''' </summary>
    Private Sub PrepImages() 'Bug 20162
        Try

            Dim vPresFullName As String

            Dim vCategoryName As String
            Dim vAddedSlides, vAddedSlidesSorted As New Collection
            vCategoryName = FriendlyFolderName(GetSelectedComboBoxItemText())
            Dim vCategories As Collection
            If vCategoryName = "All" Then
                vCategories = InsSlideCategories
            Else
                vCategories = New Collection
                ' The category name is also the collection key.
                vCategories.Add(vCategoryName, vCategoryName)
            End If

            ' Each category gets an equal share of the bar. Example: Maximum 100 with 3 categories
            ' gives 33.33, stored as 33 in the Integer.
            Dim barValue As Integer = slideProgressBar.Maximum / vCategories.Count
            Dim i As Integer

            QAlstFilesDisplayed.Items.Clear()
            For i = 1 To vCategories.Count
                vCategoryName = vCategories(i)

                Dim vVf As cVirtualFolder = gVirtualFolders.FirstOrDefault(Function(f) String.Equals(f.FolderName, FriendlyFolderName(vCategoryName), StringComparison.OrdinalIgnoreCase))
                If vVf IsNot Nothing Then

                    Dim vFolderFiles As Generic.List(Of String) = vVf.Files
                    ' The "All" entry is added while HasAllListed is False; the check is repeated
                    ' for every folder found.
                    If HasAllListed = False Then
                        QAlstFilesDisplayed.Items.Add("All")

                    End If

                    If vFolderFiles IsNot Nothing Then
                        For Each vPresFullName In vFolderFiles
                            Dim vPresFile As String = Nothing
                            DMVBLibB.iString.SplitFileFullName(vPresFullName, "", vPresFile)
                            QAlstFilesDisplayed.Items.Add(CObj(mDOM.oDMVBLib.iString).DecodeString(vPresFile))
                            Dim opened As Boolean = False
                            ' opened comes back True when the call had to open the presentation
                            ' rather than find it already open.
                            Dim pres = GetOpenedPresentation(vPresFullName, opened)

                            If pres IsNot Nothing Then

                                Dim imageFolder As String = ImgFolderByPresFullName(vCategoryName, vPresFullName, False)

                                ' The bar and its per-category share are handed on, so the value
                                ' can advance while slide names are read.
                                Dim retdict As Dictionary(Of String, String) = GetNewSlideNamePairsFromXml(vPresFullName, imageFolder, pres, barValue, slideProgressBar)
                                Dim newSlideNames As List(Of String) = New List(Of String)(retdict.Keys)

                                'Purge images that we don't need
                                PurgeOldImages(DMVBLibB.iFile.DirContents(ImgFolderByPresFullName(vCategoryName, vPresFullName, False)),
                                               newSlideNames, ImgFolderByPresFullName(vCategoryName, vPresFullName, False))

                                For Each vNewSlide In retdict
                                    ' Keys ending in ".xml" are skipped, so only slide entries
                                    ' become cSlideInfo objects.
                                    If Right(vNewSlide.Key, 4) = ".xml" Then Continue For
                                    Dim vNewSlideInfo As cSlideInfo = New cSlideInfo(vPresFullName, vCategoryName, vNewSlide)
                                    vAddedSlides.Add(vNewSlideInfo)
                                Next
                                ' Presentations opened here are recorded, keyed by their UNC form,
                                ' in gOpenedPresFullNames.
                                If opened Then gOpenedPresFullNames.Add(DMVBLibB.iFile.UseUNCs(pres.FullName), DMVBLibB.iFile.UseUNCs(pres.FullName))

                                ' Sorting happens per presentation before appending, so the final
                                ' order is category, then file, then slide index; vAddedSlides is
                                ' then emptied for the next file.
                                vAddedSlides = SortBySlideIndex(vAddedSlides)
                                For Each vAddedSlide As cSlideInfo In vAddedSlides
                                    vAddedSlidesSorted.Add(vAddedSlide)
                                Next
                                vAddedSlides = New Collection

                            End If
                        Next
                    Else
                        Logger.LogInfo("Category " & vVf.FolderName & " contains no files. Aborting thumbnail generation for the category.")
                    End If

                End If

                ' The value is capped at 100 so the category share cannot push it beyond that.
                If slideProgressBar.Value + barValue > 100 Then
                    slideProgressBar.Value = 100
                Else
                    slideProgressBar.Value = slideProgressBar.Value + barValue
                End If

            Next i
            gActiveSlides = vAddedSlidesSorted
            'Making a copy of this variable so that it can be used as a list of all the slides
            gActiveSlidesFull = gActiveSlides
            Exit Sub


        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(Err.Description, ex)
        End Try
    End Sub


    Private Sub QAbtnSearch_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles QAbtnSearch.Click
        FilterSlidesFromQuery()
    End Sub

    ''' <summary>
    ''' Stores the term, then calls the file list's selection handler directly with the list as
    ''' sender, so the same path as a user selection runs with the new term.
    ''' </summary>
    Private Sub FilterSlidesFromQuery()
        Try
            gLastSearchTerm = QAtxtSearch.Text
            QAlstFilesDisplayed_SelectedIndexChanged(QAlstFilesDisplayed, New System.EventArgs)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a restorer only when the host is Office 2010; otherwise Nothing.
    ''' </summary>
    Private Function UseWindowHideRestorer() As DMUtilities.WindowHideRestorer

        If DMVBLibB.VersionUtility.IsOffice2010(HostApp.Version) Then
            Return New DMUtilities.WindowHideRestorer(Me)
        End If

        Return Nothing
    End Function

    Private Sub InsertSlidesAndSetForeground(ByVal vToIndex As Integer, ByVal vHandle As Integer)

        ' A Using block accepts Nothing and then skips Dispose, so before version 2013 the
        ' insertion runs with no selection restoring.
        Using vSlideSelector As DMPPTLib.OriginalSlideSelectionRestorer = GetSlideSelectionRestorer()

            InsertSlidesAndSetForegroundImpl(vToIndex, vHandle)

        End Using

    End Sub

    Private Shared Function GetSlideSelectionRestorer() As DMPPTLib.OriginalSlideSelectionRestorer

        If DMVBLibB.VersionUtility.IsVersionEqualOrNewerThan2013(HostApp.Version) Then
            Return New DMPPTLib.OriginalSlideSelectionRestorer(HostApp)
        End If

        Return Nothing

    End Function


    ''' <summary>
    ''' The sender is mapped back to its box position through the collection built in
    ''' PopulateImageBoxesCollection.
    ''' </summary>
    Private Sub ImageBoxes_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs)
        Try

            Dim Index As Int16 = gImageBoxes.GetIndexFromImageSource(eventSender)

            CheckSelectStateAndSelectPic(Index)

        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    Private Sub TextBoxes_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim Index As Int16 = gImageBoxes.GetIndexFromTextBox(sender)
            CheckSelectStateAndSelectPic(Index)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shift alone appends, Shift with Ctrl extends, Ctrl alone subtracts, and any other
    ''' combination, including no key, replaces the selection.
    ''' </summary>
    Private Sub SelectPicWithModifiers(ByVal vIndex As Int16)
        Try

            If DMUtilities.ModifierKeyState.IsShiftPressed AndAlso
               DMUtilities.ModifierKeyState.IsControlPressed = False Then
                SelectPic(vIndex, DMUtilities.SelectionState.eAppend)

            ElseIf DMUtilities.ModifierKeyState.IsShiftPressed AndAlso
                   DMUtilities.ModifierKeyState.IsControlPressed = True Then
                SelectPic(vIndex, DMUtilities.SelectionState.eExtend)

            ElseIf DMUtilities.ModifierKeyState.IsControlPressed AndAlso
                   DMUtilities.ModifierKeyState.IsShiftPressed = False Then
                SelectPic(vIndex, DMUtilities.SelectionState.eSubtract)

            Else
                SelectPic(vIndex, DMUtilities.SelectionState.eReplace)

            End If


        Catch ex As Exception
            Logger.LogError("Failed to select picture", ex)
        End Try
    End Sub

    Private Sub CheckSelectStateAndSelectPic(ByVal vIndex As Integer)
        Try
            'do all of this in one program
            Dim vState As Int16 = System.Windows.Forms.Control.ModifierKeys \ 65536

            SelectPic(vIndex, vState) 'again, always select pic image at the end.
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks the box up by its text box and applies the same modifier-aware selection as a mouse
    ''' click.
    ''' </summary>
    Private Sub txtPreview_Enter(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        Try
            'select pic when tab reaches the image too

            Dim Index As Int16 = gImageBoxes.GetIndexFromTextBox(eventSender)

            CheckSelectStateAndSelectPic(Index)

        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The opened flag is passed by reference straight through to the library call, so it reports
    ''' that call's result.
    ''' </summary>
    Private Function GetOpenedPresentation(ByVal PresFullName As String, ByRef opened As Boolean) As Microsoft.Office.Interop.PowerPoint.Presentation
        'Opens the Presentation if it is not open, returns the opened presentation
        'Sets the opened flag to true if the presentation needs to be closed after use
        'Bug 29440

        Dim vOrigPresFile As String
        Dim vOrigPresPath As String
        DMVBLibB.iString.SplitFileFullName(PresFullName, vOrigPresPath, vOrigPresFile)
        Dim vPres As Microsoft.Office.Interop.PowerPoint.Presentation
        Dim vTemplFullName As String = ""


        ' For HTTP paths the full name is also passed as the template name; for other paths that
        ' argument stays empty.
        If mDOM.oDMVBLib.iString.IsHttpPath(vOrigPresPath) Then vTemplFullName = PresFullName


        Return mDOM.oDMPPTLib.iPres.GetPresB(vOrigPresFile, vOrigPresPath, vTemplFullName, Nothing, opened, False, 0, "", "", 0, "")

    End Function

    ''' <summary>
    ''' Meant for a Using block: construction sets the form's stop flag, disposal puts back whatever
    ''' value it had before.
    ''' </summary>
    Private Class ListBoxChangedEventDisabler

        Inherits EvtaTra.DisposableBase

        Private ReadOnly _form As fInsertSlides
        Private ReadOnly _originalValue As Boolean

        Public Sub New(ByVal vInsertSlidesForm As fInsertSlides)
            Try
                _form = vInsertSlidesForm
                ' The prior value is saved first so that disposal restores it rather than forcing
                ' False.
                _originalValue = _form.gStopListBoxChangedOperation
                _form.gStopListBoxChangedOperation = True
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' If construction failed before _form was set, this throws and the error is only logged.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            Try
                _form.gStopListBoxChangedOperation = _originalValue
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub

    End Class


End Class
End Namespace
