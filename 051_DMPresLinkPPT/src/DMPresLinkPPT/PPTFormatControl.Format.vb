Imports System.Windows
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
Partial Public Class PPTFormatControl

    ''' <summary>
    ''' Loads the selected shapes (Pick:) and the format categories; asks the host to show itself
    ''' when shapes are selected. False when none are.
    ''' </summary>
    Public Function Init() As Boolean
        gEvents = False
        gActivePPTShapes = iGlobal.SelectedPPTShapes()
        If gActivePPTShapes.Count = 0 Then Return False

        QAcmbActive.Items.Clear()
        For Each shape As Shape In gActivePPTShapes
            QAcmbActive.Items.Add(shape.Name)
        Next
        QAcmbCategory.Items.Clear()
        QAcmbCategory.Items.Add("User Defined")
        QAcmbCategory.Items.Add(dmStandardSlides)
        QAcmbCategory.Items.Add(dmStandardShapes)
        QArbtnVertTop.IsChecked = True
        QArbtnHorizLeft.IsChecked = True
        QAmpgPPTFormat.SelectedIndex = gcPgFormat
        gEvents = True

        QAcmbActive.SelectedIndex = 0
        QAcmbCategory.SelectedIndex = gcUserDefined
        NotifyShouldShow()
        Return True
    End Function

    ''' <summary>
    ''' The shape picked in QAcmbActive.
    ''' </summary>
    Private Function ActiveShape() As Shape
        If QAcmbActive.SelectedIndex < 0 Then Return Nothing
        Return gActivePPTShapes.Item(QAcmbActive.SelectedIndex + 1)
    End Function

    ''' <summary>
    ''' Shows the picked shape's position and size as the current values.
    ''' </summary>
    Private Sub LoadActiveShape() Handles QAcmbActive.SelectionChanged, QArbtnVertTop.CheckedStatusChanged, QArbtnVertMid.CheckedStatusChanged, QArbtnHorizLeft.CheckedStatusChanged, QArbtnHorizMid.CheckedStatusChanged
        If Not gEvents Then Exit Sub
        Dim shape As Shape = ActiveShape()
        If shape Is Nothing Then Exit Sub
        QAtxtVertCur.Text = CStr(iGlobal.ShapePosition(shape, True, QArbtnVertMid.Value))
        QAtxtHorizCur.Text = CStr(iGlobal.ShapePosition(shape, False, QArbtnHorizMid.Value))
        QAtxtWidthCur.Text = CStr(shape.Width)
        QAtxtHeightCur.Text = CStr(shape.Height)
    End Sub

    ''' <summary>
    ''' Lists the shapes of the chosen category's standard presentation (none for user defined
    ''' formats, which are the ones picked up last).
    ''' </summary>
    Private Sub QAcmbCategory_SelectionChanged() Handles QAcmbCategory.SelectionChanged
        If Not gEvents Then Exit Sub
        QAcmbFormatShape.Items.Clear()
        Dim shapes As New List(Of KeyValuePair(Of Integer, StandardShapeInfo))
        Select Case QAcmbCategory.SelectedIndex
            Case gcStdSlide
                If gStdSlidesShapeList Is Nothing Then gStdSlidesShapeList = StandardFormatShapes(True)
                shapes = gStdSlidesShapeList
            Case gcStdShape
                If gStdShapesList Is Nothing Then gStdShapesList = StandardFormatShapes(False)
                shapes = gStdShapesList
        End Select
        For Each item In shapes
            QAcmbFormatShape.Items.Add(item.Value.DMShapeName)
        Next
        QAcmbFormatShape.IsEnabled = shapes.Count > 0
        If shapes.Count > 0 Then QAcmbFormatShape.SelectedIndex = 0
        UpdateFormatPreview()
    End Sub

    ''' <summary>
    ''' Each shape of the standard slides (vStdSlides) or standard shapes presentation, with the ID
    ''' of its slide.
    ''' </summary>
    Private Function StandardFormatShapes(vStdSlides As Boolean) As List(Of KeyValuePair(Of Integer, StandardShapeInfo))
        Dim shapes As New List(Of KeyValuePair(Of Integer, StandardShapeInfo))
        Dim info As StandardPresentationInfo = iGlobal.StandardFormats(vStdSlides)
        If info Is Nothing Then Return shapes
        For Each slide In info.Slides
            For Each shape In slide.Shapes
                shapes.Add(New KeyValuePair(Of Integer, StandardShapeInfo)(slide.ID, shape))
            Next
        Next
        Return shapes
    End Function

    ''' <summary>
    ''' Gives the selected shapes the formats of the chosen standard shape, or the formats picked
    ''' up last.
    ''' </summary>
    Private Sub QAbtnApplyPickup_Click() Handles QAbtnApplyPickup.Click
        Try
            Dim source As Shape = Nothing
            Dim stdSlides As Boolean = QAcmbCategory.SelectedIndex = gcStdSlide
            If QAcmbCategory.SelectedIndex <> gcUserDefined Then
                If QAcmbFormatShape.SelectedIndex < 0 Then Exit Sub
                Dim item = If(stdSlides, gStdSlidesShapeList, gStdShapesList)(QAcmbFormatShape.SelectedIndex)
                source = iGlobal.StandardFormatShape(stdSlides, item.Key, item.Value.Name)
                If source Is Nothing Then Exit Sub
            End If
            iGlobal.ApplyFormats(source, gActivePPTShapes)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub QAchkbox_Changed() Handles QAchkboxVert.Changed, QAchkboxHoriz.Changed, QAchkboxWidth.Changed, QAchkboxHeight.Changed
        QAtxtVertNew.IsEnabled = QAchkboxVert.Value
        QAtxtHorizNew.IsEnabled = QAchkboxHoriz.Value
        QAtxtWidthNew.IsEnabled = QAchkboxWidth.Value
        QAtxtHeightNew.IsEnabled = QAchkboxHeight.Value
    End Sub

    ''' <summary>
    ''' Moves a shape to the new positions that are checked.
    ''' </summary>
    Private Sub SetPosition(vShape As Shape)
        If QAchkboxVert.Value Then iGlobal.SetShapePosition(vShape, True, QArbtnVertMid.Value, CSng(Val(QAtxtVertNew.Text)))
        If QAchkboxHoriz.Value Then iGlobal.SetShapePosition(vShape, False, QArbtnHorizMid.Value, CSng(Val(QAtxtHorizNew.Text)))
    End Sub

    ''' <summary>
    ''' Gives a shape the new width and height that are checked.
    ''' </summary>
    Private Sub SetSize(vShape As Shape)
        iGlobal.SetShapeSize(vShape,
                             If(QAchkboxWidth.Value, CSng(Val(QAtxtWidthNew.Text)), New Single?),
                             If(QAchkboxHeight.Value, CSng(Val(QAtxtHeightNew.Text)), New Single?),
                             QAchkboxLockRatio.Value)
    End Sub

    ''' <summary>
    ''' Preview: the picked shape only; Apply: every selected shape.
    ''' </summary>
    Private Sub QAbtnPreviewPosn_Click() Handles QAbtnPreviewPosn.Click
        If ActiveShape() IsNot Nothing Then SetPosition(ActiveShape())
        LoadActiveShape()
    End Sub

    Private Sub QAbtnApplyPosn_Click() Handles QAbtnApplyPosn.Click
        For Each shape As Shape In gActivePPTShapes
            SetPosition(shape)
        Next
        LoadActiveShape()
    End Sub

    Private Sub QAbtnPreviewSize_Click() Handles QAbtnPreviewSize.Click
        If ActiveShape() IsNot Nothing Then SetSize(ActiveShape())
        LoadActiveShape()
    End Sub

    Private Sub QAbtnApplySize_Click() Handles QAbtnApplySize.Click
        For Each shape As Shape In gActivePPTShapes
            SetSize(shape)
        Next
        LoadActiveShape()
    End Sub

    ''' <summary>
    ''' Picks the next selected shape; after the last one the host is asked to hide.
    ''' </summary>
    Private Sub QAbtnNext_Click() Handles QAbtnNextPosn.Click, QAbtnNextSize.Click
        If QAcmbActive.SelectedIndex + 1 < QAcmbActive.Items.Count Then
            QAcmbActive.SelectedIndex += 1
        Else
            NotifyShouldHide()
        End If
    End Sub

End Class
End Namespace
