' Runs a five-step wizard form that re-applies a template's slide master to a presentation and
' sets its view mode and the colours used for imported Excel pictures. Init lists the templates
' from the local templates folder, reads the window's black-and-white state and the stored
' colours, stacks every step frame at the placeholder's position and shows the first step. Next
' and Back then move gStep between 0 and 4. The colour labels keep their OLE colour in Tag, and
' btnGo_Click reads those Tags when it saves. btnGo_Click works in a fixed order: remember the
' template, apply the master, set the view, save the colours, refresh the links. It closes the
' form whether or not a step throws.
Option Strict Off
Option Explicit On
Imports Microsoft.Office.Core
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint


Namespace DMPresLinkPPT
''' <summary>
''' The (Re)Apply Template wizard: picks a template, applies its slide master, sets the colour /
''' grayscale view and the font and fill colours of imported Excel pictures, which it can re-import.
''' </summary>
Partial Public Class fApplyMaster
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleForm

    ''' <summary>
    ''' Set only by Init, and read by btnGo_Click, ApplyMaster and ApplyViewMode, so Init must run
    ''' before Go is clicked.
    ''' </summary>
    Private gPres As PowerPoint.Presentation
    ''' <summary>
    ''' Cleared while Init fills the controls and set again at its end.
    ''' </summary>
    Private gEvents As Boolean
    ''' <summary>
    ''' Zero-based index of the visible step frame, from 0 to 4. The step label shows it plus one.
    ''' </summary>
    Private gStep As Integer
    Private gOrigBlackWhite As Boolean   'original black and white setup in source pot.

    ''' <summary>
    ''' Fills the wizard for vPres: the templates of the local templates folder (the active one
    ''' selected), its view mode and the stored picture colours; shows step 1. False when there
    ''' is no template to apply.
    ''' </summary>
    Public Function Init(vPres As PowerPoint.Presentation) As Boolean
        gPres = vPres
        gEvents = False
        ' Clearing first keeps a second Init from listing templates twice.
        cmbTemplate.Items.Clear()
        Dim templatesPath As String = oDMVBLib.iFileLocations.PresLinkLocalTemplatesPath
        If IO.Directory.Exists(templatesPath) Then
            For Each folder As String In IO.Directory.GetDirectories(templatesPath)
                ' A folder counts as a template only if its blank POT file exists. The folder name
                ' becomes the item text, and btnGo_Click rebuilds the cTemplate from that name.
                Dim candidate As New cTemplate With {.Name = IO.Path.GetFileName(folder)}
                If IO.File.Exists(candidate.BlankPOTFullName) Then cmbTemplate.Items.Add(candidate.Name)
            Next
        End If
        If cmbTemplate.Items.Count = 0 Then
            DMVBLibB.iScreen.DMMsgBox("", "No template was found in " & templatesPath & ".", MsgBoxStyle.OkOnly, mConst.dmPlainCaption)
            Return False
        End If
        ' IndexOf gives -1 when the remembered active template is not listed, and Math.Max turns
        ' that -1 into 0, so the first template is selected.
        cmbTemplate.SelectedIndex = Math.Max(0, cmbTemplate.Items.IndexOf(mPL.ActiveTemplateName()))
        chkApplyMaster.Checked = True
        ' When the first window is in black and white, the Gray option is chosen, otherwise Color.
        ' The BW option is not set here.
        gOrigBlackWhite = (vPres.Windows(1).BlackAndWhite = MsoTriState.msoTrue)
        optScaleColor.Checked = Not gOrigBlackWhite
        OptScaleGray.Checked = gOrigBlackWhite
        SetColorLabel(lblXLRangeFont, mPL.PictureFontColor())
        SetColorLabel(lblChartFont, mPL.XLChartFontColor())
        SetColorLabel(lblTableFill, mPL.XLTableFillColor())
        ' Every step frame is moved onto the placeholder so that they overlap, and ShowStep then
        ' makes only one of them visible.
        For Each frame As System.Windows.Forms.GroupBox In frmStep
            frame.Location = frmPlaceholder.Location
        Next
        frmPlaceholder.Visible = False
        ShowStep(0)
        gEvents = True
        Return True
    End Function

    Private Sub ShowStep(vStep As Integer)
        gStep = vStep
        ' Expects frmStep to hold exactly five frames, indexed 0 to 4.
        For i As Integer = 0 To 4
            frmStep(i).Visible = (i = vStep)
        Next
        lblStep.Text = "Step " & (vStep + 1) & " of 5:"
        btnBack.Enabled = vStep > 0
        ' Next is disabled on the last step and Back on the first. The click handlers check the
        ' same bounds again.
        btnNext.Enabled = vStep < 4
    End Sub

    ''' <summary>
    ''' A colour label shows its colour (an OLE colour, kept in Tag); dmColorUnchanged shows none.
    ''' </summary>
    Private Shared Sub SetColorLabel(vLabel As System.Windows.Forms.Label, vColor As Integer)
        vLabel.Tag = vColor
        ' The unchanged marker shows as the plain control colour, but Tag still keeps the marker
        ' itself, so saving writes the marker back unchanged.
        vLabel.BackColor = If(vColor = DMVBLibB.mConst.dmColorUnchanged, System.Drawing.SystemColors.Control, System.Drawing.ColorTranslator.FromOle(vColor))
    End Sub

    Private Shared Sub PickColor(vLabel As System.Windows.Forms.Label)
        ' The dialog opens on the label's current back colour. For an unchanged label that is the
        ' control colour, and pressing OK stores it as a real colour. Cancel leaves the label as
        ' it was.
        Using dialog As New System.Windows.Forms.ColorDialog With {.Color = vLabel.BackColor, .FullOpen = True}
            If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then SetColorLabel(vLabel, System.Drawing.ColorTranslator.ToOle(dialog.Color))
        End Using
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        If gStep < 4 Then ShowStep(gStep + 1)
    End Sub

    Private Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        If gStep > 0 Then ShowStep(gStep - 1)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub lblInstruct_Click(sender As Object, e As EventArgs) Handles lblInstruct.Click
        ' Builds the help text from the current frame's caption plus the non-empty texts of its
        ' labels, joined by line breaks. A blank line is added only when there is label text.
        Dim notes As String = String.Join(vbCrLf, frmStep(gStep).Controls.OfType(Of System.Windows.Forms.Label).Select(Function(l) l.Text).Where(Function(t) t <> ""))
        DMVBLibB.iScreen.DMMsgBox("", frmStep(gStep).Text & If(notes = "", "", vbCrLf & vbCrLf & notes), MsgBoxStyle.OkOnly, mConst.dmPlainCaption)
    End Sub

    Private Sub lblXLRangeFont_Click(sender As Object, e As EventArgs) Handles lblXLRangeFont.Click
        PickColor(lblXLRangeFont)
    End Sub

    Private Sub lblChartFont_Click(sender As Object, e As EventArgs) Handles lblChartFont.Click
        PickColor(lblChartFont)
    End Sub

    Private Sub lblTableFill_DoubleClick(sender As Object, e As EventArgs) Handles lblTableFill.DoubleClick
        PickColor(lblTableFill)
    End Sub

    ''' <summary>
    ''' The stored defaults for pictures on a light background (for print), or on a dark one
    ''' (for a slide show).
    ''' </summary>
    Private Sub btnXLPicPrint_Click(sender As Object, e As EventArgs) Handles btnXLPicPrint.Click
        SetDefaultColors(False)
    End Sub

    Private Sub btnXLPicDark_Click(sender As Object, e As EventArgs) Handles btnXLPicDark.Click
        SetDefaultColors(True)
    End Sub

    Private Sub SetDefaultColors(vDark As Boolean)
        ' Dark picks the Show setting keys and light picks the Print keys, for range font, table
        ' fill and chart font alike.
        SetColorLabel(lblXLRangeFont, mPL.ColorSetting(If(vDark, mConst.dmRegDefTablePicFontColorShow, mConst.dmRegDefTablePicFontColorPrint)))
        SetColorLabel(lblTableFill, mPL.ColorSetting(If(vDark, mConst.dmRegDefTablePicFillColorShow, mConst.dmRegDefTablePicFillColorPrint)))
        SetColorLabel(lblChartFont, mPL.ColorSetting(If(vDark, mConst.dmRegDefChartFontColorShow, mConst.dmRegDefChartFontColorPrint)))
    End Sub

    Private Sub btnGo_Click(sender As Object, e As EventArgs) Handles btnGo.Click
        Try
            Dim templateName As String = CStr(cmbTemplate.SelectedItem)
            If chkRememberTemplate.Checked Then mPL.SetActiveTemplateName(templateName)
            ' The template path is rebuilt from the selected name, in the same way Init checked
            ' it.
            If chkApplyMaster.Checked Then ApplyMaster(New cTemplate With {.Name = templateName}.BlankPOTFullName)
            ApplyViewMode()
            If chkRememberFontColor.Checked Then
                ' The range font colour is passed on as text from Tag, while the chart and fill
                ' colours are passed as integers.
                If chkXLRangeFont.Checked Then oDMLinkLib.iConst.SetPictureFontColor(CStr(lblXLRangeFont.Tag))
                If chkChartFont.Checked Then mPL.SetXLChartFontColor(CInt(lblChartFont.Tag))
                If chkTableFill.Checked Then mPL.SetXLTableFillColor(CInt(lblTableFill.Tag))
            End If
            If chkUpdateXLPicsNow.Checked Then
                Dim linkItems As DMVBLibB.iCollection = oGlobal.PresentationLinkItems(gPres)
                ' UpdateLinkItems is called only when the presentation has at least one link item.
                If linkItems.Count > 0 Then mPPTDLL.UpdateLinkItems(linkItems, DBNull.Value, False, False, False, Nothing, False)
            End If
            ' Reached only when every step above succeeded. After an exception, DialogResult is
            ' left as it was.
            DialogResult = System.Windows.Forms.DialogResult.OK
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            DMVBLibB.iScreen.DMMsgBox("", "The template could not be applied: " & ex.Message, MsgBoxStyle.OkOnly, mConst.dmPlainCaption)
        End Try
        Close()
    End Sub

    ''' <summary>
    ''' Applies the template's slide master; with chkControlPLFontSizes the placeholders' text keeps
    ''' the font sizes it had.
    ''' </summary>
    Private Sub ApplyMaster(vTemplateFullName As String)
        ' Each placeholder's text range is saved with its font size before ApplyTemplate.
        ' Afterwards the same range objects get those sizes back. When the box is unchecked, the
        ' list stays empty and nothing is restored.
        Dim sizes As New List(Of KeyValuePair(Of PowerPoint.TextRange, Single))
        If chkControlPLFontSizes.Checked Then
            For Each slide As PowerPoint.Slide In gPres.Slides
                For Each shape As PowerPoint.Shape In slide.Shapes
                    If shape.Type = MsoShapeType.msoPlaceholder AndAlso shape.HasTextFrame = MsoTriState.msoTrue Then sizes.Add(New KeyValuePair(Of PowerPoint.TextRange, Single)(shape.TextFrame.TextRange, shape.TextFrame.TextRange.Font.Size))
                Next
            Next
        End If
        gPres.ApplyTemplate(vTemplateFullName)
        For Each fontSize In sizes
            fontSize.Key.Font.Size = fontSize.Value
        Next
    End Sub

    ''' <summary>
    ''' Colour, grayscale or pure black and white view (PowerPoint's View menu switches, by their ids).
    ''' </summary>
    Private Sub ApplyViewMode()
        Dim window As PowerPoint.DocumentWindow = gPres.Windows(1)
        ' Both Gray and BW turn the window's black-and-white flag on. Only Color turns it off and
        ' stops here.
        window.BlackAndWhite = If(optScaleColor.Checked, MsoTriState.msoFalse, MsoTriState.msoTrue)
        If optScaleColor.Checked Then Exit Sub
        ' Looks up the menu control for pure black and white or for grayscale by its id. When no
        ' control is found, only the window flag set above takes effect.
        Dim control = HostApp.CommandBars.FindControl(Id:=If(optScaleBW.Checked, mConst.dmPPTXPViewColorBlackWhiteMenuID, mConst.dmPPTXPViewColorGrayscaleMenuID))
        If control IsNot Nothing Then control.Execute()
    End Sub

End Class
End Namespace
