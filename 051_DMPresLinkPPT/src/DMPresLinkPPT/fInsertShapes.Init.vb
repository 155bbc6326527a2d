Imports System.IO
Imports System.Windows.Input
Imports BrataRex.InsertFormControls
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
Partial Public Class fInsertShapes

    ''' <summary>
    ''' Sixteen image boxes make one page, so page p shows the 0-based shapes (p-1)*16 through
    ''' p*16-1; the 1-based collections are read at that index plus 1.
    ''' </summary>
    Private Const ShapesPerPage As Integer = 16

    ''' <summary>
    ''' Hooks the sixteen image boxes, lists "All" and the library's categories and shows the
    ''' first one.
    ''' </summary>
    Private Sub Init(vIsAdmin As Boolean)
        ' The full, unsorted and active lists all start as the same empty Collection until
        ' PrepImages and the sort handler replace them.
        gOpenedPresFullNames = New Collection
        gActiveShapes = New Collection
        gActiveShapesFull = gActiveShapes
        gActiveShapesUnsorted = gActiveShapes
        gActivePage = 1
        ' The image boxes are hooked here, before the category combo is filled and a category
        ' selected.
        PopulateImageBoxesCollection()
        QAcmbCategory.Items.Clear()
        ' "All" is always item 0, so item 1 is the first real category; PrepImages turns "All"
        ' back into every category.
        QAcmbCategory.Items.Add(mConst.dmAll)
        For Each category As String In InsShapeCategories()
            QAcmbCategory.Items.Add(FriendlyFolderName(category))
        Next
        ' DoEnabling runs while gActiveShapes is still empty, so Insert starts disabled here.
        DoEnabling(vIsAdmin)
        ' The first real category is shown when there is one; an empty library falls back to
        ' "All".
        If QAcmbCategory.Items.Count > 1 Then QAcmbCategory.SelectedIndex = 1 Else QAcmbCategory.SelectedIndex = 0
    End Sub

    Private Sub fInsertShapes_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ReleaseImageBoxAllocatedResources()
    End Sub

    ''' <summary>
    ''' Renaming shapes is for admins; placing needs a shape in the list.
    ''' </summary>
    Private Sub DoEnabling(vIsAdmin As Boolean)
        QAbtnUpdateNames.IsEnabled = vIsAdmin
        ' Insert is enabled only if the current shape list holds at least one entry.
        QAbtnInsert.IsEnabled = gActiveShapes IsNot Nothing AndAlso gActiveShapes.Count > 0
    End Sub

    ''' <summary>
    ''' Loads the shapes of the categories (Nothing: the selected one, or every one for "All"):
    ''' the pictures of an image folder category, else the shapes of its presentations, with their
    ''' images made where the presentation is newer.
    ''' </summary>
    Private Sub PrepImages(vCategories As Collection)
        ' With no categories passed, the combo's friendly text is turned back into a folder name
        ' and compared with "All" ignoring case.
        If vCategories Is Nothing Then
            Dim selected = UnfriendlyFolderName(CType(GetSelectedComboBoxItemText(), String))
            If String.Equals(selected, mConst.dmAll, StringComparison.OrdinalIgnoreCase) Then
                vCategories = InsShapeCategories()
            Else
                vCategories = New Collection From {selected}
            End If
        End If
        Dim shapes As New Collection
        For Each category As String In vCategories
            ' An image folder category reads its folder from ImageFilePath.xml in the category's
            ' folder; a URL there is swapped for the local folder of that SharePoint category.
            If IsCategoryImageFolderType(category) Then
                Dim imageFolder = GetImageFolderFilePath(Path.Combine(FolderCategories(), category, "ImageFilePath.xml"))
                If DMUtilities.Win.PathIsURL(imageFolder) Then imageFolder = GetLocalImageFolderPathBySharePointCategory(category)
                PopulateCollectionWithImages(shapes, imageFolder, category)
            Else
                For Each shapeInfo As cShapeInfo In CategoryShapes(category)
                    ' A thumbnail is made only where needed, before the shape is listed, so the
                    ' grid has an image to load.
                    GenerateThumbIfNecessary(category, shapeInfo.ImageFolderPath, shapeInfo.GraphicObject, shapeInfo.FilePath, shapeInfo.FullPath)
                    shapes.Add(shapeInfo)
                Next
            End If
        Next
        gActiveShapes = shapes
        ' The unsorted list is a separate copy, so the sort box can sort gActiveShapes and later
        ' get the loaded order back.
        gActiveShapesUnsorted = CopyCollection(shapes)
    End Sub

    Private Sub SortShapesIfNeeded()
        ' IsChecked is a nullable Boolean, so comparing with True treats an unset box as
        ' unchecked.
        If QAchkboxSort.IsChecked = True Then
            gActiveShapes = SortGraphicsByTitle(gActiveShapesUnsorted)
        Else
            ' The unchecked case still copies, so later filtering never shares the saved unsorted
            ' collection.
            gActiveShapes = CopyCollection(gActiveShapesUnsorted)
        End If
    End Sub

    ''' <summary>
    ''' Shows the shapes vFrom to vTo (0-based, one page) in the image boxes; boxes past the last
    ''' shape are emptied.
    ''' </summary>
    Private Sub RefreshImages(vFrom As Integer, vTo As Integer)
        ' The page follows from the first index: vFrom 32 gives 32 \ 16 + 1 = 3.
        gActivePage = vFrom \ ShapesPerPage + 1
        Dim graphicsInfo As GraphicsInfo
        Dim imageCaption As String
        For shapeIndex = vFrom To vTo
            Dim boxIndex = shapeIndex - vFrom
            ' A range wider than the grid is cut off at the last box.
            If boxIndex >= gImageBoxes.Count Then Exit For
            ' A shape found at this index fills the box; past the end of the list the box's
            ' caption is cleared and its image reset.
            If TryGetGraphicsInfoAndImageCaptionByIndex(shapeIndex, graphicsInfo, imageCaption) Then
                ReplaceImageInGrid(boxIndex, graphicsInfo, imageCaption)
            Else
                gImageBoxes(boxIndex).ImageText = ""
                ResetImageBoxAndMarkForDisposal(gImageBoxes(boxIndex))
            End If
        Next
        ' Ceiling division with a floor of 1: 33 shapes give (33 + 15) \ 16 = 3 pages, and 0
        ' shapes give "Page 1 of 1".
        Dim pageCount = Math.Max(1, (gActiveShapes.Count + ShapesPerPage - 1) \ ShapesPerPage)
        statusBarPage.Content = $"Page {gActivePage} of {pageCount}"
        ' The selection is dropped because its box indices pointed at the previous page's shapes.
        gSelectedIndices = New Collection
    End Sub

    Private Sub ShowPage(vPage As Integer)
        ' Page 2 shows shapes 16 to 31.
        RefreshImages((vPage - 1) * ShapesPerPage, vPage * ShapesPerPage - 1)
        ResetProgressAndStatusBars()
    End Sub

    ''' <summary>
    ''' vState as the modifier keys give it: 0 selects the one box, 1 (Shift) and 3 (Shift+Ctrl)
    ''' add the boxes from the last selected one, 2 (Ctrl) toggles the box.
    ''' </summary>
    Private Sub SelectedIndices(vIndex As Integer, vState As Integer)
        ' Clicks on a box past the grid or on an empty box are ignored, leaving the selection as
        ' it was.
        If vIndex < 0 OrElse vIndex >= gImageBoxes.Count OrElse gImageBoxes(vIndex).IsEmpty() Then Return
        Dim selected = gSelectedIndices.Cast(Of Integer).ToList()
        Select Case vState
            Case 1, 3
                ' gSelectedIndex is the anchor, the last box picked: with anchor 2 and click 5,
                ' boxes 2 to 5 are added to what is already selected.
                For i = Math.Min(gSelectedIndex, vIndex) To Math.Max(gSelectedIndex, vIndex)
                    If Not selected.Contains(i) Then selected.Add(i)
                Next
            Case 2
                If selected.Contains(vIndex) Then selected.Remove(vIndex) Else selected.Add(vIndex)
            Case Else
                selected = New List(Of Integer) From {vIndex}
        End Select
        ' The clicked box becomes the anchor for the next Shift selection, whatever the mode.
        gSelectedIndex = vIndex
        gSelectedIndices = New Collection
        ' The collection is rebuilt in ascending box order, so shapes are later inserted in grid
        ' order, not click order.
        For i = 0 To gImageBoxes.Count - 1
            If selected.Contains(i) Then
                gSelectedIndices.Add(i)
                gImageBoxes(i).Highlight()
            Else
                gImageBoxes(i).Unhighlight()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Places the selected shapes in the active slide, the last one kept as NewShape, and closes.
    ''' </summary>
    Private Sub InsertShapeAndCloseDialog()
        Try
            For Each boxIndex As Integer In gSelectedIndices
                ' Box index maps to the 1-based list: page 2, box 3 gives (2-1)*16 + 3 + 1 = 20.
                Dim graphic As GraphicsInfo = gActiveShapes((gActivePage - 1) * ShapesPerPage + boxIndex + 1)
                Dim pasted = InsertGraphicInActiveSlide(graphic)
                ' NewShape is overwritten on each paste, so it ends as the first shape of the last
                ' graphic placed.
                If pasted IsNot Nothing AndAlso pasted.Count > 0 Then NewShape = pasted(1)
            Next
            ' Close is reached only when every insert succeeds; an exception is logged and the
            ' dialog stays open.
            Close()
        Catch ex As Exception
            Logger.LogError("Error while inserting shape.", ex)
        End Try
    End Sub

    Private Sub FilterShapesFromQuery()
        ' The query always filters the full list, so a new search does not narrow the previous
        ' result.
        gActiveShapes = FilterGraphicsByTitle(gActiveShapesFull, QAtxtSearch.Text)
        ShowPage(1)
    End Sub

    Private Sub RenameShapesOnPage()
        For boxIndex = 0 To gImageBoxes.Count - 1
            ' Only the shapes on the current page are looked at, stopping at the list's end.
            Dim shapeIndex = (gActivePage - 1) * ShapesPerPage + boxIndex + 1
            If shapeIndex > gActiveShapes.Count Then Exit For
            Dim shapeInfo = TryCast(gActiveShapes(shapeIndex), cShapeInfo)
            Dim newTitle = gImageBoxes(boxIndex).GetText()
            ' A shape is renamed only when its entry is a cShapeInfo that allows renaming and the
            ' caption is non-empty and differs from its title after ReplaceBadChars.
            If shapeInfo IsNot Nothing AndAlso shapeInfo.CanRename() AndAlso Not String.IsNullOrEmpty(newTitle) AndAlso newTitle <> ReplaceBadChars(shapeInfo.Title) Then
                shapeInfo.Rename(newTitle)
            End If
        Next
    End Sub

#Region "Control handlers"

    Private Sub picPreview_GotFocus(sender As Object, e As EventArgs)
        ' Focus and a mouse press both select the box.
        SelectedIndices(gImageBoxes.GetIndexFromImageSource(sender))
    End Sub

    Private Sub picPreview_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        SelectedIndices(gImageBoxes.GetIndexFromImageSource(sender))
    End Sub

    ''' <summary>
    ''' The selection stays when the focus moves on (to Place in Slide, say).
    ''' </summary>
    Private Sub picPreview_LostFocus(sender As Object, e As EventArgs)
    End Sub

    Private Sub picPreview_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs)
        ' Enter on an image places the selection and closes, as the Insert button does.
        If e.KeyCode = System.Windows.Forms.Keys.Enter Then InsertShapeAndCloseDialog()
    End Sub

    Private Sub txtPreview_Enter(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim index = gImageBoxes.GetIndexFromTextBox(sender)
        If index < 0 Then Return
        ' The caption's text is kept so txtPreview_Leave can put it back; the flag pairs each
        ' Leave with the Enter that saved it.
        gUndoText = gImageBoxes(index).GetText()
        gDidInitUndo = True
        SelectedIndices(index)
    End Sub

    ''' <summary>
    ''' A caption that may not be renamed gets its text back.
    ''' </summary>
    Private Sub txtPreview_Leave(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim index = gImageBoxes.GetIndexFromTextBox(sender)
        ' A Leave without a matching Enter has nothing saved to restore and does nothing.
        If index < 0 OrElse Not gDidInitUndo Then Return
        gDidInitUndo = False
        ' Admins keep their edit for Update Names; for anyone else the caption reverts.
        If Not oDMVBLib.iProduct.Admin Then gImageBoxes(index).ImageText = gUndoText
    End Sub

    Private Sub txtPreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        Dim index = gImageBoxes.GetIndexFromTextBox(sender)
        If index >= 0 Then SelectedIndices(index)
    End Sub

    Private Sub QAcmbCategory_KeyUp(sender As Object, e As KeyEventArgs)
        ' Enter in the category box moves the focus to the first image.
        If e.Key = Key.Enter AndAlso gImageBoxes.Count > 0 Then gImageBoxes(0).FocusImage()
    End Sub

    Private Sub QAtxtSearch_KeyUp(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then FilterShapesFromQuery()
    End Sub

    Private Sub QAbtnSearch_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        FilterShapesFromQuery()
    End Sub

    Private Sub QAchkboxSort_CheckStateChanged(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The handler can fire before Init hooks the boxes; it is ignored then.
        If gImageBoxes Is Nothing Then Return
        SortShapesIfNeeded()
        ' The sorted (or unsorted) list becomes the new full list, and an active search is run
        ' again on it, so filtering and sorting both hold.
        gActiveShapesFull = gActiveShapes
        If Not String.IsNullOrEmpty(QAtxtSearch.Text) Then gActiveShapes = FilterGraphicsByTitle(gActiveShapesFull, QAtxtSearch.Text)
        ShowPage(1)
    End Sub

    Private Sub QAbtnUpdateNames_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        RenameShapesOnPage()
        ' The same page is redrawn so the captions show the names as renamed.
        ShowPage(gActivePage)
    End Sub

    Private Sub QAbtnPrevious_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If gActivePage > 1 Then ShowPage(gActivePage - 1)
    End Sub

    Private Sub QAbtnNext_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Next moves on only when shapes lie past this page: 33 shapes on page 2 gives 33 > 32, so
        ' page 3 is shown.
        If gActiveShapes.Count > gActivePage * ShapesPerPage Then ShowPage(gActivePage + 1)
    End Sub

    Private Sub QAbtnInsert_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        InsertShapeAndCloseDialog()
    End Sub

    Private Sub QAbtnClose_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Cancel is set before closing so the caller can tell Close from a successful insert.
        Cancel = True
        Close()
    End Sub

    ''' <summary>
    ''' The Leave handlers of the search box and the buttons: the selected boxes stay highlighted
    ''' when the focus leaves a control.
    ''' </summary>
    Private Sub QAtxtSearch_Leave(sender As Object, e As System.Windows.RoutedEventArgs)
        HighlightSelectedBoxes()
    End Sub

    Private Sub QAbtnUpdateNames_Leave(sender As Object, e As System.Windows.RoutedEventArgs)
        HighlightSelectedBoxes()
    End Sub

    Private Sub QAbtnPrevious_Leave(sender As Object, e As System.Windows.RoutedEventArgs)
        HighlightSelectedBoxes()
    End Sub

    Private Sub QAbtnNext_Leave(sender As Object, e As System.Windows.RoutedEventArgs)
        HighlightSelectedBoxes()
    End Sub

    Private Sub QAbtnInsert_Leave(sender As Object, e As System.Windows.RoutedEventArgs)
        HighlightSelectedBoxes()
    End Sub

    Private Sub QAbtnClose_Leave(sender As Object, e As System.Windows.RoutedEventArgs)
        HighlightSelectedBoxes()
    End Sub

    Private Sub HighlightSelectedBoxes()
        If gImageBoxes Is Nothing Then Return
        For Each boxIndex As Integer In gSelectedIndices
            ' Saved indices beyond the box count are skipped rather than highlighted.
            If boxIndex < gImageBoxes.Count Then gImageBoxes(boxIndex).Highlight()
        Next
    End Sub

#End Region

End Class
End Namespace
