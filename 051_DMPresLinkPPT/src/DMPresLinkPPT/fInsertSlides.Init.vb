Imports System.IO
Imports System.Windows.Controls
Imports DMLinkLib.BrowseFiles
Imports EvtaTra.Utilities
Imports UIExtensions

Namespace DMPresLinkPPT
Partial Public Class fInsertSlides

    ''' <summary>
    ''' Fifteen image boxes make one page; page p shows the 1-based slides (p-1)*15+1 through p*15.
    ''' </summary>
    Private Const SlidesPerPage As Integer = 15

    Public Sub New(vParentHandle As IntPtr)
        MyBase.New(vParentHandle)
        InitializeComponent()
        ' The browse view model's two commands route to BrowseSharePointOnline and
        ' BrowseLocalDrive; its third argument follows the SharePoint Online setting.
        _viewModel = New fInsertSlidesViewModel(TemplateUpdatesPromptFactory.TemplateUpdatesPromptServiceInstance,
                                                New BrowseFilesViewModel(New DMUtilities.RelayCommand(AddressOf BrowseSharePointOnline), New DMUtilities.RelayCommand(AddressOf BrowseLocalDrive),
                                                                         DMLinkLib.LinkHealing.SharePointOnlineSettings.Instance.IsBelreVoSharePointOnlineEnabled()))
        DataContext = _viewModel
        ' The Browse button binds to the nested browse view model rather than the window's own.
        QAbtnBrowse.DataContext = _viewModel.BrowseFilesViewModel
        ' The launch command runs once the bindings are set, at the end of construction.
        _viewModel.OnLaunchCommand.Execute(Nothing)
    End Sub

    ''' <summary>
    ''' Hooks the image boxes and lists "All" and the template's virtual folders, the first one shown.
    ''' </summary>
    Private Function Init(vIsAdmin As Boolean) As Boolean
        ' Any failure while loading is logged and reported as False instead of being thrown.
        Try
            gOpenedPresFullNames = New Collection
            gSelectedIndices = New Collection
            gSelectedSlides = New Collection
            gActiveSlides = New Collection
            gActiveSlidesFull = gActiveSlides
            ' The virtual folders are loaded before the combo is filled, since InsSlideCategories
            ' reads them.
            gVirtualFolders = LoadVirtualFolders()
            PopulateImageBoxesCollection()
            QAbtnDelete.IsEnabled = vIsAdmin
            QAcmbCategory.Items.Clear()
            ' Combo entries are ComboBoxItems, so the Open Files search later reads their Content.
            QAcmbCategory.Items.Add(New ComboBoxItem With {.Content = mConst.dmAll})
            For Each category As String In InsSlideCategories
                QAcmbCategory.Items.Add(New ComboBoxItem With {.Content = FriendlyFolderName(category)})
            Next
            ' The first real category is selected when there is one, else "All".
            QAcmbCategory.SelectedIndex = If(QAcmbCategory.Items.Count > 1, 1, 0)
            Return True
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A new Collection is built on each read, in gVirtualFolders order, the same order the combo
    ''' lists them after "All".
    ''' </summary>
    Private ReadOnly Property InsSlideCategories As Collection
        Get
            Dim categories As New Collection
            For Each folder In gVirtualFolders
                categories.Add(folder.FolderName)
            Next
            Return categories
        End Get
    End Property

    Private ReadOnly Property HasAllListed As Boolean
        Get
            Return QAlstFilesDisplayed.Items.Contains(mConst.dmAll)
        End Get
    End Property

    Private Sub QAcmbCategory_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles QAcmbCategory.SelectionChanged
        ' A cleared selection (-1) is ignored.
        If QAcmbCategory.SelectedIndex < 0 Then Return
        PrepImages()
        ' Selecting the first file fires the file-list handler, which fills gActiveSlides and
        ' shows page 1.
        If QAlstFilesDisplayed.Items.Count > 0 Then QAlstFilesDisplayed.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Shows the slides of the selected deck ("All": of every deck) whose title holds the last
    ''' search term.
    ''' </summary>
    Private Sub QAlstFilesDisplayed_SelectedIndexChanged(sender As Object, e As EventArgs) Handles QAlstFilesDisplayed.SelectionChanged
        ' Nothing is filtered while the suppression flag is set, before any slides are loaded, or
        ' with no file selected.
        If gStopListBoxChangedOperation OrElse gActiveSlidesFull Is Nothing OrElse QAlstFilesDisplayed.SelectedIndex < 0 Then Return
        Dim fileName = GetItemString(QAlstFilesDisplayed, QAlstFilesDisplayed.SelectedIndex)
        gActiveSlides = New Collection
        For Each slideInfo As cSlideInfo In gActiveSlidesFull
            ' A slide is kept when its deck's file name matches, ignoring case, or "All" is
            ' picked, and its title holds the last search term, ignoring case; an empty term keeps
            ' every slide.
            If (fileName = mConst.dmAll OrElse String.Equals(Path.GetFileName(slideInfo.SourcePres), fileName, StringComparison.OrdinalIgnoreCase)) AndAlso
               (String.IsNullOrEmpty(gLastSearchTerm) OrElse slideInfo.GetSlideTitle().IndexOf(gLastSearchTerm, StringComparison.CurrentCultureIgnoreCase) >= 0) Then
                gActiveSlides.Add(slideInfo)
            End If
        Next
        SetLinkCheckBox()
        ShowSlidesPage(1)
    End Sub

    Private Sub ShowSlidesPage(vPage As Integer)
        gActivePage = vPage
        gSelectedIndices = New Collection
        gSelectedSlides = New Collection
        For boxIndex = 0 To gImageBoxes.Count - 1
            ' Page 2, box 0 maps to slide (2-1)*15 + 0 + 1 = 16.
            Dim slideIndex = (vPage - 1) * SlidesPerPage + boxIndex + 1
            If slideIndex <= gActiveSlides.Count Then
                Dim slideInfo As cSlideInfo = gActiveSlides(slideIndex)
                ' The box's previous picture is reset before the new one is loaded into it.
                ResetImageBoxAndMarkForDisposal(gImageBoxes(boxIndex))
                LoadNewPicture(gImageBoxes(boxIndex), slideInfo.ImageFullName)
                gImageBoxes(boxIndex).ImageText = slideInfo.GetSlideTitle()
            Else
                gImageBoxes(boxIndex).ImageText = ""
                ResetImageBoxAndMarkForDisposal(gImageBoxes(boxIndex))
            End If
        Next
        ' Ceiling division with a floor of 1: 31 slides give (31 + 14) \ 15 = 3 pages.
        statusLabelPage.Content = $"Page {vPage} of {Math.Max(1, (gActiveSlides.Count + SlidesPerPage - 1) \ SlidesPerPage)}"
        QAbtnPrevious.IsEnabled = vPage > 1
        ' Next is enabled only when slides remain past this page.
        QAbtnNext.IsEnabled = gActiveSlides.Count > vPage * SlidesPerPage
    End Sub

    ''' <summary>
    ''' vState: replace selects the one slide, append adds it, extend adds those from the last
    ''' selected one, subtract takes it away.
    ''' </summary>
    Private Sub SelectPic(vIndex As Integer, vState As DMUtilities.SelectionState)
        ' A box past the last slide is ignored: with 31 slides on page 3, box 1 gives 30 + 1 = 31,
        ' which is not below 31.
        If gImageBoxes Is Nothing OrElse vIndex < 0 OrElse vIndex >= gImageBoxes.Count OrElse
           (gActivePage - 1) * SlidesPerPage + vIndex >= gActiveSlides.Count Then Return
        Dim selected = gSelectedIndices.Cast(Of Integer).ToList()
        Select Case vState
            Case DMUtilities.SelectionState.eAppend
                If Not selected.Contains(vIndex) Then selected.Add(vIndex)
            Case DMUtilities.SelectionState.eExtend
                For i = Math.Min(gSelectedIndex, vIndex) To Math.Max(gSelectedIndex, vIndex)
                    If Not selected.Contains(i) Then selected.Add(i)
                Next
            Case DMUtilities.SelectionState.eSubtract
                ' Subtract removes the box if present; unlike Ctrl in the shapes dialog it never
                ' adds.
                selected.Remove(vIndex)
            Case Else
                selected = New List(Of Integer) From {vIndex}
        End Select
        gSelectedIndex = vIndex
        gSelectedIndices = New Collection
        gSelectedSlides = New Collection
        For i = 0 To gImageBoxes.Count - 1
            If selected.Contains(i) Then
                gSelectedIndices.Add(i)
                ' Selected slides are collected in ascending box order, which is the order they
                ' are later inserted.
                gSelectedSlides.Add(gActiveSlides((gActivePage - 1) * SlidesPerPage + i + 1))
                gImageBoxes(i).Highlight()
            Else
                gImageBoxes(i).Unhighlight()
            End If
        Next
        statusLabelSelected.Content = $"{gSelectedSlides.Count} selected"
    End Sub

    Private Sub ImageBoxes_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs)
        ' Enter on an image inserts the selection and closes.
        If e.KeyCode = System.Windows.Forms.Keys.Enter Then InsertSelectedSlidesAndClose()
    End Sub

    Private Sub ImageBox_GotKeyboardFocus(sender As Object, e As EventArgs)
        ' Keyboard focus on a box selects it according to the modifier keys.
        CheckSelectStateAndSelectPic(gImageBoxes.GetIndexFromImageSource(sender))
    End Sub

    ''' <summary>
    ''' Inserts the selected slides, in order, from vToIndex on in the active presentation, and
    ''' brings its window (vHandle) to the front.
    ''' </summary>
    Private Sub InsertSlidesAndSetForegroundImpl(vToIndex As Integer, vHandle As Integer)
        Dim index = vToIndex
        For Each slideInfo As cSlideInfo In gSelectedSlides
            ' PowerPoint inserts after slide index, and index grows by one per slide, so each
            ' slide lands after the one before it in their selected order.
            HostApp.ActivePresentation.Slides.InsertFromFile(slideInfo.SourcePres, index, slideInfo.SlideIndex, slideInfo.SlideIndex)
            index += 1
        Next
        ' A zero handle skips bringing the window forward.
        If vHandle <> 0 Then DMUtilities.Win.SetForegroundWindow(New IntPtr(vHandle))
    End Sub

    Private Sub InsertSelectedSlidesAndClose()
        Try
            Dim slide = DMPPTLib.iPres.ActiveSlide(HostApp.ActivePresentation)
            ' With no active slide the index is 0, so the slides go in at the start of the
            ' presentation.
            InsertSlidesAndSetForeground(If(slide Is Nothing, 0, slide.SlideIndex), HostApp.HWND)
            ' Close runs only if the insert succeeds; errors are logged and the dialog stays open.
            Close()
        Catch ex As Exception
            Logger.LogError("Error while inserting slides.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The chosen decks go into the Open Files category, which is then shown.
    ''' </summary>
    Private Sub BrowseFilesAndLoadSlides(vBrowseOption As BrowseOption)
        Dim files As String()
        If vBrowseOption = BrowseOption.SharePointOnline Then
            ' The cloud picker returns file objects, of which only the full path URL is kept.
            files = oDMVBLib.iFile.GetOpenFilesForCloud(New Windows.Interop.WindowInteropHelper(Me).Handle, "", ".ppt,.pot,.pptx,.pptm,.potx,.potm", True).Select(Function(x) x.FullPathUrl).ToArray()
        Else
            files = TryCast(oDMVBLib.iFile.GetOpenFilesFullName("", mPL.InsSlidesLastBrowseDir(), oDMVBLib.iConst.dmFilterPPT, "txt", "BelreVo -- Choose File", True), String())
        End If
        ' No files, or an empty first name, means the pick was cancelled.
        If files Is Nothing OrElse files.Length = 0 OrElse files(0) = "" Then Return
        Dim openFiles = gVirtualFolders.FirstOrDefault(Function(f) String.Equals(f.FolderName, mConst.dmOpenFiles, StringComparison.OrdinalIgnoreCase))
        ' The Open Files folder is made on first use and added to both the folder list and the
        ' combo, keeping their orders in step.
        If openFiles Is Nothing Then
            openFiles = New cVirtualFolder With {.FolderName = mConst.dmOpenFiles, .Files = New List(Of String)}
            gVirtualFolders.Add(openFiles)
            QAcmbCategory.Items.Add(New ComboBoxItem With {.Content = mConst.dmOpenFiles})
        End If
        ' Files already in the folder are skipped, compared case-sensitively.
        openFiles.Files.AddRange(files.Where(Function(f) Not openFiles.Files.Contains(f)))
        Dim openFilesIndex = QAcmbCategory.Items.Count - 1
        For i = 0 To QAcmbCategory.Items.Count - 1
            ' The combo is searched by content; if no match is found the last item is used.
            If String.Equals(CStr(QAcmbCategory.Items(i).Content), mConst.dmOpenFiles) Then openFilesIndex = i
        Next
        ' If Open Files is already selected, setting the index would raise no change event, so the
        ' handler is called directly to reload the slides.
        If QAcmbCategory.SelectedIndex = openFilesIndex Then QAcmbCategory_SelectionChanged(QAcmbCategory, Nothing) Else QAcmbCategory.SelectedIndex = openFilesIndex
    End Sub

    Private Sub QAbtnInsert_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles QAbtnInsert.Click
        InsertSelectedSlidesAndClose()
    End Sub

    Private Sub QAbtnClose_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles QAbtnClose.Click
        Close()
    End Sub

    Private Sub QAbtnPrevious_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles QAbtnPrevious.Click
        If gActivePage > 1 Then ShowSlidesPage(gActivePage - 1)
    End Sub

    Private Sub QAbtnNext_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles QAbtnNext.Click
        ' Next moves on only when slides lie past this page.
        If gActiveSlides.Count > gActivePage * SlidesPerPage Then ShowSlidesPage(gActivePage + 1)
    End Sub

End Class
End Namespace
