Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods
Imports Excel = Microsoft.Office.Interop.Excel

Namespace VbaForms
Partial Public Class fCreateStyle

    'The scratch workbook the preview is made on (the user settings window's)
    Private gScratchWorkbook As ScratchWorkbook

    Public Sub New()
        MyBase.New(mDOM.ExcelHandle)
        InitializeComponent()
        ' Only fills lists and defaults; any preview asked for now returns at once, because
        ' bInitialized stays False until Init sets it.
        InitializeFields()
    End Sub

    ''' <summary>
    ''' The combo boxes that stand for Excel's values: each choice's caption and value in turn.
    ''' </summary>
    Private Function Choices() As Dictionary(Of CompatibleComboBox, Object())
        ' Each array alternates caption and value: even positions hold captions and odd positions
        ' the Excel constants. ShowChoice and Chosen rely on this pairing. A new dictionary is
        ' built on every call.
        Return New Dictionary(Of CompatibleComboBox, Object()) From {
            {QAcmbHorizontalAlignment, {"General", Excel.XlHAlign.xlHAlignGeneral, "Left", Excel.XlHAlign.xlHAlignLeft, "Center", Excel.XlHAlign.xlHAlignCenter,
                                        "Right", Excel.XlHAlign.xlHAlignRight, "Justify", Excel.XlHAlign.xlHAlignJustify}},
            {QAcmbVerticalAlignments, {"Top", Excel.XlVAlign.xlVAlignTop, "Center", Excel.XlVAlign.xlVAlignCenter, "Bottom", Excel.XlVAlign.xlVAlignBottom, "Justify", Excel.XlVAlign.xlVAlignJustify}},
            {QAcmbOrientation, {"Horizontal", Excel.XlOrientation.xlHorizontal, "Vertical", Excel.XlOrientation.xlVertical, "Upward", Excel.XlOrientation.xlUpward, "Downward", Excel.XlOrientation.xlDownward}},
            {QAcmbUnderline, {"None", Excel.XlUnderlineStyle.xlUnderlineStyleNone, "Single", Excel.XlUnderlineStyle.xlUnderlineStyleSingle, "Double", Excel.XlUnderlineStyle.xlUnderlineStyleDouble}},
            {QAcmbBorderWeight, {gcHairlineEntry, Excel.XlBorderWeight.xlHairline, "Thin", Excel.XlBorderWeight.xlThin, "Medium", Excel.XlBorderWeight.xlMedium, "Thick", Excel.XlBorderWeight.xlThick}},
            {QAcmbBorderStyle, {gcBorderNameNone, Excel.XlLineStyle.xlLineStyleNone, gcBorderNameSolid, Excel.XlLineStyle.xlContinuous, gcBorderNameDouble, Excel.XlLineStyle.xlDouble,
                                gcBorderNameDashed, Excel.XlLineStyle.xlDash, gcBorderNameDotted, Excel.XlLineStyle.xlDot, gcBorderNameDashDotDot, CType(5, Excel.XlLineStyle)}}}
    End Function

    ''' <summary>
    ''' The boxes that put a part in the style, by the cStyle flag that leaves the part as the cell
    ''' has it (transparent): a box ticked, the flag off.
    ''' </summary>
    Private Function PartBoxes() As Dictionary(Of String, CompatibleCheckBox)
        ' Each key must be a public field name of cStyle, because ShowStyle and FieldsStyle look
        ' it up with GetField; a name that matches no such field gives Nothing there.
        Return New Dictionary(Of String, CompatibleCheckBox) From {
            {"bTransNumberFormat", QAchkboxNumberFormat}, {"bTransHorizontalAlignment", QAchkboxHorizontalAlignment}, {"bTransVerticalAlignment", QAchkboxVerticalAlignment},
            {"bTransOrientation", QAchkboxOrientation}, {"bTransIndents", QAchkboxIndentSpace}, {"bTransFontSetting", QAchkboxFont}, {"bTransFontSize", QAchkboxFontSize},
            {"bTransFontStyle", QAchkboxFontStyle}, {"bTransFontColor", QAchkboxFontColor}, {"bTransCellColor", QAchkboxCellColor}, {"bTransUnderline", QAchkboxUnderLine},
            {"bTransShrinkToFit", QAchkboxShrinkToFit}, {"bTransWrapText", QAchkboxWrapText}, {"bTransStrikeThrough", QAchkboxStrikeThrough}, {"bTransBorders", QAchkboxBorders}}
    End Function

    Private Sub InitializeFields()
        For Each lChoice In Choices()
            ' Keeps only the even positions, the captions; for underline the list is None, Single,
            ' Double, and list index k maps back to array position 2k+1.
            lChoice.Key.List = lChoice.Value.Where(Function(v, i) i Mod 2 = 0).ToArray()
        Next
        ' Sixteen entries, 0 to 15, so a list index equals its indent count.
        QAcmbIndents.List = Enumerable.Range(0, 16).ToArray()
        QAcmbStyleCategory.List = mConst.StyleCategories()
        QArbtnDataShort.Value = True
        ' There is nothing to undo until a capture has been made.
        QAbtnUndoCapture.Enabled = False
        lblExplanation.Text = "A part whose box is cleared is left as the cell has it."
    End Sub

    ''' <summary>
    ''' Opens on vStyle, one of vStyles; for a new style (Nothing) on the formats of a blank cell,
    ''' in the category vDefaultCategory. OK puts the style among vStyles; the preview is made on
    ''' the scratch workbook's first sheet.
    ''' </summary>
    Public Sub Init(ByVal vStyles As cStyles, ByVal vStyle As cStyle, ByVal vDefaultCategory As Long, ByVal vScratchWorkbook As ScratchWorkbook)
        Styles = vStyles
        ' Style stays Nothing for a new style, even though captured defaults are shown;
        ' FieldsStyle then starts from New cStyle, and OK adds the style instead of replacing one.
        Style = vStyle
        DefaultCategory = vDefaultCategory
        ' Stored before ShowStyle, because the preview it draws reads the scratch workbook.
        gScratchWorkbook = vScratchWorkbook
        If IsNull(vStyle) Then
            vStyle = New cStyle With {.Category = DefaultCategory}
            Dim lSheet As Excel.Worksheet = gScratchWorkbook?.Workbook()?.Worksheets(1)
            If lSheet IsNot Nothing Then
                ' Clearing first keeps formats left by an earlier preview out of the defaults
                ' captured from A1; without a scratch sheet, the new style keeps cStyle's own
                ' defaults, with only the category set.
                lSheet.Cells.Clear()
                vStyle.Capture(lSheet.Cells(1, 1))
            End If
        Else
            Title = "Edit Style"
        End If
        ' Set before ShowStyle, so that its preview is actually drawn.
        bInitialized = True
        ShowStyle(vStyle)
    End Sub

    Private Sub ShowChoice(ByVal vCombo As CompatibleComboBox, ByVal vValue As Object)
        ' Array.IndexOf matches with Object.Equals on the boxed values. Centre alignment sits at
        ' position 5, which gives list index 5\2 = 2, the caption Center. A value not in the array
        ' gives -1, a blank box.
        Dim lIndex As Integer = Array.IndexOf(Choices()(vCombo), vValue)
        vCombo.ListIndex = If(lIndex < 0, -1, lIndex \ 2)
    End Sub

    Private Function Chosen(ByVal vCombo As CompatibleComboBox) As Object
        ' The inverse of ShowChoice: list index 2 reads position 5, the constant; no choice
        ' returns Nothing, and FieldsStyle writes that into the style.
        Return If(vCombo.ListIndex < 0, Nothing, Choices()(vCombo)(2 * vCombo.ListIndex + 1))
    End Function

    ''' <summary>
    ''' Shows the style in the fields, then its preview.
    ''' </summary>
    Private Sub ShowStyle(ByVal vStyle As cStyle)
        ' While this is off, Field_Changed and Borders_Changed skip their previews, so filling
        ' every field here does not redraw once per field.
        mDOM.bRespond = False
        QAtxtFriendlyName.Text = vStyle.FriendlyName
        NumberFormatText = vStyle.NumberFormat
        QAtxtComments.Text = vStyle.Comments
        ' Categories count from 1 in cStyle and from 0 in the list; FieldsStyle adds the 1 back.
        QAcmbStyleCategory.ListIndex = vStyle.Category - 1
        ShowChoice(QAcmbHorizontalAlignment, vStyle.HorizontalAlignment)
        ShowChoice(QAcmbVerticalAlignments, vStyle.VerticalAlignment)
        ShowChoice(QAcmbOrientation, vStyle.Orientation)
        ShowChoice(QAcmbUnderline, vStyle.Underline)
        ShowChoice(QAcmbBorderWeight, vStyle.BorderWeight)
        ShowChoice(QAcmbBorderStyle, vStyle.BorderStyle)
        QAcmbIndents.ListIndex = vStyle.Indents
        FontName = vStyle.FontName
        FontBold = vStyle.Bold
        FontItalic = vStyle.Italics
        FontSize = vStyle.Size
        ' The labels' backgrounds are the only store of the chosen colours; FieldsStyle reads them
        ' back with ToVbColor.
        QAlblTextColor.Background = vStyle.FontColor.ToSolidColorBrush()
        QAlblCellColor.Background = vStyle.CellColor.ToSolidColorBrush()
        QAlblBorderColor.Background = vStyle.BorderColor.ToSolidColorBrush()
        ' Each true/false pair is set both ways, so the button the style calls for shows as
        ' chosen.
        QArbtnShrinkToFitTrue.Value = vStyle.ShrinkToFit
        QArbtnShrinktoFitFalse.Value = Not vStyle.ShrinkToFit
        QArbtnWrapTextTrue.Value = vStyle.WrapText
        QArbtnWrapTextFalse.Value = Not vStyle.WrapText
        QArbtnStrikeThroughTrue.Value = vStyle.FontStrikeThrough
        QArbtnStrikeThroughFalse.Value = Not vStyle.FontStrikeThrough
        Dim lSides As CompatibleCheckBox() = {QAchkboxTop, QAchkboxBottom, QAchkboxLeft, QAchkboxRight}
        Dim lDrawn As Boolean() = {vStyle.bBorderTop, vStyle.bBorderBottom, vStyle.bBorderLeft, vStyle.bBorderRight}
        For i As Integer = 0 To 3
            lSides(i).Value = lDrawn(i)
        Next
        ' All four sides drawn selects All, none selects None, and a mix, such as top and bottom
        ' only, selects Selected sides.
        QArbtnAllActive.Value = lDrawn.All(Function(b) b)
        QArbtnNoneActive.Value = Not lDrawn.Any(Function(b) b)
        QArbtnSelectedSides.Value = Not (QArbtnAllActive.Value OrElse QArbtnNoneActive.Value)
        QAchkboxApplyToCells.Value = vStyle.bBordersInternal
        For Each lPart In PartBoxes()
            ' The box shows the inverse of the transparent flag: bTransFontSize True leaves the
            ' size as the cell has it, so the font size box is cleared.
            lPart.Value.Value = Not CBool(GetType(cStyle).GetField(lPart.Key).GetValue(vStyle))
        Next
        ' Runs before the preview, so the side boxes match the All or None option before
        ' FieldsStyle reads them.
        EnableSides()
        UpdatePreviewAndSetTrueResponse()
    End Sub

    ''' <summary>
    ''' The style the fields show: the style edited (a copy, or a new one) with their values.
    ''' </summary>
    Private Function FieldsStyle() As cStyle
        ' Works on a copy, so the stored style is untouched until PutStyle; members the form does
        ' not show keep the edited style's values.
        Dim lStyle As cStyle = If(Style Is Nothing, New cStyle, Style.Copy())
        lStyle.FriendlyName = Trim(QAtxtFriendlyName.Text)
        lStyle.NumberFormat = NumberFormatText
        lStyle.Comments = QAtxtComments.Text
        ' No category chosen (list index -1) writes category 0.
        lStyle.Category = QAcmbStyleCategory.ListIndex + 1
        lStyle.HorizontalAlignment = Chosen(QAcmbHorizontalAlignment)
        lStyle.VerticalAlignment = Chosen(QAcmbVerticalAlignments)
        lStyle.Orientation = Chosen(QAcmbOrientation)
        lStyle.Underline = Chosen(QAcmbUnderline)
        lStyle.BorderWeight = Chosen(QAcmbBorderWeight)
        lStyle.BorderStyle = Chosen(QAcmbBorderStyle)
        ' Max turns the -1 of an unchosen indent into 0.
        lStyle.Indents = Math.Max(QAcmbIndents.ListIndex, 0)
        lStyle.FontName = FontName
        lStyle.Bold = FontBold
        lStyle.Italics = FontItalic
        lStyle.Size = FontSize
        lStyle.FontColor = QAlblTextColor.Background.ToVbColor()
        lStyle.CellColor = QAlblCellColor.Background.ToVbColor()
        lStyle.BorderColor = QAlblBorderColor.Background.ToVbColor()
        lStyle.ShrinkToFit = QArbtnShrinkToFitTrue.Value
        lStyle.WrapText = QArbtnWrapTextTrue.Value
        lStyle.FontStrikeThrough = QArbtnStrikeThroughTrue.Value
        lStyle.bBorderTop = QAchkboxTop.Value
        lStyle.bBorderBottom = QAchkboxBottom.Value
        lStyle.bBorderLeft = QAchkboxLeft.Value
        lStyle.bBorderRight = QAchkboxRight.Value
        lStyle.bBordersInternal = QAchkboxApplyToCells.Value
        For Each lPart In PartBoxes()
            ' Writes back the inverse of each box, mirroring ShowStyle.
            GetType(cStyle).GetField(lPart.Key).SetValue(lStyle, Not lPart.Value.Value)
        Next
        Return lStyle
    End Function

    ''' <summary>
    ''' The sample the option buttons choose, in the style the fields show, as Excel pictures it on
    ''' the scratch workbook's sheet. A number format Excel cannot read gives way to the last one
    ''' it took.
    ''' </summary>
    Private Sub UpdatePreview()
        If Not bInitialized Then Return
        Try
            imgPreview.Clear()
            ' A missing scratch workbook or sheet leaves the preview blank, already cleared,
            ' without throwing.
            Dim lSheet As Excel.Worksheet = gScratchWorkbook?.Workbook()?.Worksheets(1)
            If lSheet Is Nothing Then Return
            lSheet.Cells.Clear()
            Dim lCell As Excel.Range = lSheet.Cells(1, 1)
            lCell.Value = PreviewSample(QArbtnDataLong.Value, QArbtnDataMedium.Value, QArbtnDate.Value, QArbtnText.Value)
            Try
                ' Excel throws when it cannot read a format; the Catch puts the last accepted
                ' format back in the field, so the FieldsStyle call below and OK carry the
                ' accepted one.
                lCell.NumberFormat = NumberFormatText
                lLastValidNumFormat = NumberFormatText
            Catch ex As Exception
                NumberFormatText = lLastValidNumFormat
            End Try
            ' Applied after the number format, so the style's own parts decide the final look of
            ' the cell.
            FieldsStyle().Apply(lCell)
            ' CopyPicture puts the bitmap on the clipboard, and SetImageFromClipboard reads it
            ' straight back.
            lCell.CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlBitmap)
            imgPreview.SetImageFromClipboard()
        Catch ex As Exception
            ' Any Excel failure is only logged, and the preview stays cleared.
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The sides are chosen one by one under Selected sides, else all or none are; a border style
    ''' of none leaves nothing to choose.
    ''' </summary>
    Private Sub EnableSides()
        ' A border style that is unchosen or None disables the sides frame and the weight box.
        Dim lLines As Boolean = Not IsNull(GetSelectedStyleComboboxItemText()) AndAlso GetSelectedStyleComboboxItemText() <> gcBorderNameNone
        fmActiveBorders.IsEnabled = lLines
        QAcmbBorderWeight.Enabled = lLines
        For Each lSide In {QAchkboxTop, QAchkboxBottom, QAchkboxLeft, QAchkboxRight}
            lSide.Enabled = QArbtnSelectedSides.Value
            ' Under All the four boxes are ticked and under None they are cleared, so the border
            ' flags that FieldsStyle reads from the boxes follow the option.
            If Not QArbtnSelectedSides.Value Then lSide.Value = QArbtnAllActive.Value
        Next
    End Sub

    Private Sub Field_Changed() Handles QAcmbHorizontalAlignment.SelectionChanged, QAcmbVerticalAlignments.SelectionChanged, QAcmbOrientation.SelectionChanged,
            QAcmbIndents.SelectionChanged, QAcmbUnderline.SelectionChanged, QAcmbBorderWeight.SelectionChanged, QAtxtNumberFormat.LostFocus,
            QAchkboxNumberFormat.Click, QAchkboxHorizontalAlignment.Click, QAchkboxVerticalAlignment.Click, QAchkboxOrientation.Click, QAchkboxIndentSpace.Click,
            QAchkboxFont.Click, QAchkboxFontSize.Click, QAchkboxFontStyle.Click, QAchkboxFontColor.Click, QAchkboxCellColor.Click, QAchkboxUnderLine.Click,
            QAchkboxShrinkToFit.Click, QAchkboxWrapText.Click, QAchkboxStrikeThrough.Click, QAchkboxBorders.Click, QAchkboxApplyToCells.Click,
            QAchkboxTop.Click, QAchkboxBottom.Click, QAchkboxLeft.Click, QAchkboxRight.Click,
            QArbtnShrinkToFitTrue.Click, QArbtnShrinktoFitFalse.Click, QArbtnWrapTextTrue.Click, QArbtnWrapTextFalse.Click,
            QArbtnStrikeThroughTrue.Click, QArbtnStrikeThroughFalse.Click,
            QArbtnText.Click, QArbtnDataLong.Click, QArbtnDataMedium.Click, QArbtnDataShort.Click, QArbtnDate.Click
        ' The number format is read on LostFocus, not on each keystroke.
        If mDOM.bRespond Then UpdatePreview()
    End Sub

    Private Sub Borders_Changed() Handles QAcmbBorderStyle.SelectionChanged, QArbtnNoneActive.Click, QArbtnAllActive.Click, QArbtnSelectedSides.Click
        ' EnableSides runs first, so the side boxes are in step with the option before the preview
        ' reads them.
        If Not mDOM.bRespond Then Return
        EnableSides()
        UpdatePreview()
    End Sub

    Private Sub QAbtnFont_Click() Handles QAbtnFont.Click
        ' The preview is redrawn only when the font dialog reports a choice; unlike the field
        ' handlers, there is no bRespond check here.
        If oDMVBLib.iWinAPI().GetFontFromUser(FontName, FontBold, FontItalic, FontSize) Then UpdatePreview()
    End Sub

    ''' <summary>
    ''' A colour label opens the colour picker on its colour.
    ''' </summary>
    Private Sub Color_Click(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles QAlblTextColor.MouseLeftButtonUp, QAlblCellColor.MouseLeftButtonUp, QAlblBorderColor.MouseLeftButtonUp
        ' The label's current colour is what the picker opens on; a cancelled picker leaves the
        ' label and the preview as they were.
        Dim lColor As Integer = CType(sender, CompatibleLabel).Background.ToVbColor()
        If Not DMVBLibB.iWinAPI.GetColorFromUser(lColor) Then Return
        CType(sender, CompatibleLabel).Background = lColor.ToSolidColorBrush()
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' The active cell's formats come into the fields; Undo Capture brings back what they showed.
    ''' </summary>
    Private Sub QAbtnCaptureStyle_Click() Handles QAbtnCaptureStyle.Click
        ' With no active cell, for example when no sheet is active, nothing happens.
        If HostApp.ActiveCell Is Nothing Then Return
        lUndoCaptureStyle = FieldsStyle()
        ' Two separate FieldsStyle calls give two copies, so capturing into lStyle cannot change
        ' the undo snapshot.
        Dim lStyle As cStyle = FieldsStyle()
        lStyle.Capture(HostApp.ActiveCell)
        ShowStyle(lStyle)
        QAbtnUndoCapture.Enabled = True
    End Sub

    Private Sub QAbtnUndoCapture_Click() Handles QAbtnUndoCapture.Click
        ' Only one level of undo: once used, it is cleared.
        If lUndoCaptureStyle Is Nothing Then Return
        ShowStyle(lUndoCaptureStyle)
        lUndoCaptureStyle = Nothing
        QAbtnUndoCapture.Enabled = False
    End Sub

    ''' <summary>
    ''' The style the fields show goes among the styles: in the edited style's place, or with Save
    ''' As New (or for a new style) at their end; a name that is empty or another style's is
    ''' refused.
    ''' </summary>
    Private Sub QAbtnOk_Click() Handles QAbtnOK.Click
        Dim lStyle As cStyle = FieldsStyle()
        ' With bSaveAsNew set, Nothing is passed as the style to replace, so the style is
        ' appended.
        If Not PutStyle(Styles.Collection, lStyle, If(bSaveAsNew, Nothing, Style)) Then
            ' Resetting the flag on refusal means a later plain OK replaces the edited style
            ' again.
            bSaveAsNew = False
            DMVBLibB.iScreen.DMMsgBox("", "Please give the style a name that no other style has.", MsgBoxStyle.Exclamation, "BelreVo", Nothing, 0UI)
            Return
        End If
        ' NewStyle is set only on success; the False path leaves it unchanged.
        NewStyle = lStyle
        DialogResult = True
    End Sub

    Private Sub QAbtnSaveAsNew_Click() Handles QAbtnSaveAsNew.Click
        bSaveAsNew = True
        ' Save As New reuses OK's path with the flag set.
        QAbtnOk_Click()
    End Sub

    Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
        DialogResult = False
    End Sub

End Class
End Namespace
