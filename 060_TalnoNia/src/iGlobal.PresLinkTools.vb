Option Strict Off
Option Explicit On

Imports EvtaTra.Utilities
Imports DMVBLibB
Imports VBC = DMVBLibB.mConst
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The menu's tools that the dispatcher hands on: chart sizing and Y axes, print areas and the
''' selection as landmarks, sends to Word, table rules, standard colours and fonts.
''' </summary>
Partial Public Class iGlobal

#Region "Charts"

    ''' <summary>
    ''' The active chart, or Nothing when no chart is active.
    ''' </summary>
    Private Shared Function ActiveChartOrNothing() As Excel.Chart
        Try
            Return HostApp.ActiveChart
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sizes the active chart to the export size of the user settings (ExportWidth and ExportHeight
    ''' in ExportUnits): dmLocateNoChartSel without a chart; a chart stays as it is while no size is
    ''' set.
    ''' </summary>
    Public Function ResizeChartToPPTPLOnEmbXLC() As Integer
        Dim vChart As Excel.Chart = ActiveChartOrNothing()
        If vChart Is Nothing Then Return VBC.dmLocateNoChartSel
        Dim vWidth = fUserSettings.ReadSetting(dmRegExportWidth, "")
        Dim vHeight = fUserSettings.ReadSetting(dmRegExportHeight, "")
        If IsNumeric(vWidth) AndAlso IsNumeric(vHeight) Then
            Dim vPoints As Double = fUserSettings.PointsPerUnit(CStr(fUserSettings.ReadSetting(dmRegExportUnits, "")))
            Dim vHolder As Object = vChart.Parent
            vHolder.Width = CDbl(vWidth) * vPoints
            vHolder.Height = CDbl(vHeight) * vPoints
        End If
        Return VBC.dmLocateOK
    End Function

    Public Sub ResizeChartToPPTPL()
        If ResizeChartToPPTPLOnEmbXLC() = VBC.dmLocateNoChartSel Then DMVBLibB.iScreen.DMMsgBox("", dmNoChartSel, , mConst.dmPlainCaption())
    End Sub

    ''' <summary>
    ''' The smallest of 1, 2, 2.5 and 5 times a power of ten that is not below vValue (0 for 0), the
    ''' top a value axis rounds its largest value up to.
    ''' </summary>
    Public Shared Function AxisCeiling(vValue As Double) As Double
        If vValue <= 0 Then Return 0
        Dim vPower As Double = Math.Pow(10, Math.Floor(Math.Log10(vValue)))
        For Each vStep In {1.0, 2.0, 2.5, 5.0, 10.0}
            If vStep * vPower >= vValue - vPower * 0.000000001 Then Return vStep * vPower
        Next
        Return 10 * vPower
    End Function

    ''' <summary>
    ''' Sets the active chart's value axis from its data: the top to the largest value rounded up
    ''' (AxisCeiling), and, unless vTopOnly, the bottom to 0, or to the smallest value rounded down
    ''' where some are negative; vNumberFormat, where given, is the axis labels' format.
    ''' </summary>
    Public Sub AdjustYAxis(vTopOnly As Boolean, vNumberFormat As String)
        Dim vChart As Excel.Chart = ActiveChartOrNothing()
        If vChart Is Nothing Then
            DMVBLibB.iScreen.DMMsgBox("", dmNoChartSel, , mConst.dmPlainCaption())
            Exit Sub
        End If
        Dim vValues As New List(Of Double)
        For Each vSeries In vChart.SeriesCollection()
            For Each vValue In vSeries.Values
                If IsNumeric(vValue) Then vValues.Add(CDbl(vValue))
            Next
        Next
        If vValues.Count = 0 Then Exit Sub
        Dim vAxis As Object = vChart.Axes(Excel.XlAxisType.xlValue)
        vAxis.MaximumScale = AxisCeiling(vValues.Max())
        If Not vTopOnly Then vAxis.MinimumScale = If(vValues.Min() < 0, -AxisCeiling(-vValues.Min()), 0)
        If vNumberFormat <> "" Then vAxis.TickLabels.NumberFormat = vNumberFormat
    End Sub

    ''' <summary>
    ''' Deletes the copy of a chart made for a send: the chart's holder (or the shape itself).
    ''' </summary>
    Public Sub NukeDupedChart(ByRef rChartDupe As Object)
        If rChartDupe Is Nothing Then Exit Sub
        If TypeOf rChartDupe Is Excel.Chart Then rChartDupe.Parent.Delete() Else rChartDupe.Delete()
        rChartDupe = Nothing
    End Sub

    ''' <summary>
    ''' Shows the standard chart dialog over Excel.
    ''' </summary>
    Public Sub InsertStdChart()
        Dim vForm As New fInsChart(New IntPtr(HostApp.Hwnd))
        vForm.Show(EvtaTra.Models.FormShowConstants.Modal)
    End Sub

    ''' <summary>
    ''' The name of a chart sheet's data sheet (the chart's name plus " DATA"), "" when it has none.
    ''' </summary>
    Public Function ChartSourceSheetName(ByVal vOpenWkbName As String, ByVal vChartSheetName As String) As String
        Dim vWkb As Excel.Workbook = GaldaTro.SafeXLCalls.TryGetWorkbook(HostApp, vOpenWkbName)
        If vWkb Is Nothing Then Return ""
        Dim vWks As Excel.Worksheet = ChartSourceSheetByName(vWkb.Sheets(vChartSheetName))
        Return If(vWks Is Nothing, "", vWks.Name)
    End Function

    ''' <summary>
    ''' The chart of an open workbook by its name (an embedded chart's or a chart sheet's), or Nothing.
    ''' </summary>
    Private Shared Function ChartByName(vWkb As Excel.Workbook, vChartName As String) As Object
        For Each vSheet In vWkb.Sheets
            If vSheet.Name = vChartName AndAlso TypeOf vSheet Is Excel.Chart Then Return vSheet
            If TypeOf vSheet Is Excel.Worksheet Then
                For Each vHolder As Excel.ChartObject In vSheet.ChartObjects()
                    If vHolder.Name = vChartName Then Return vHolder.Chart
                Next
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A chart series' texts: its name and its category labels.
    ''' </summary>
    Public Function ChartSeriesTextVars(ByVal vWkbName As String, ByVal vChartName As String, ByVal vSeriesNum As Integer) As Object
        Dim vWkb As Excel.Workbook = GaldaTro.SafeXLCalls.TryGetWorkbook(HostApp, vWkbName)
        If vWkb Is Nothing Then Return Nothing
        Dim vChart As Object = ChartByName(vWkb, vChartName)
        If vChart Is Nothing Then Return Nothing
        Dim vSeries As Object = vChart.SeriesCollection(vSeriesNum)
        Return New Object() {CStr(vSeries.Name), vSeries.XValues}
    End Function

    ''' <summary>
    ''' Exports a picture of each chart of the active (gallery) workbook to its Images\XLCharts
    ''' folder, named after the chart.
    ''' </summary>
    Public Sub RetakeXLCGalleryPics()
        Dim vWkb As Excel.Workbook = HostApp.ActiveWorkbook
        If vWkb Is Nothing Then Exit Sub
        Dim vFolder As String = System.IO.Path.Combine(vWkb.Path, dmFolderImages, dmFolderImagesXLCs)
        System.IO.Directory.CreateDirectory(vFolder)
        For Each vSheet In vWkb.Worksheets
            For Each vHolder As Excel.ChartObject In vSheet.ChartObjects()
                vHolder.Chart.Export(System.IO.Path.Combine(vFolder, vHolder.Name & ".png"))
            Next
        Next
    End Sub

#End Region

#Region "Landmarks of the selection and print areas"

    ''' <summary>
    ''' The landmark of each sheet's print area (the sheet-level Print_Area name); sheets without
    ''' one are left out.
    ''' </summary>
    Private Shared Function PrintAreaSrcLMs(vWkb As Excel.Workbook, vSheets As IEnumerable) As iSrcLMs
        Dim vLMs As New iSrcLMs
        For Each vWks As Excel.Worksheet In vSheets
            For Each vName As Excel.Name In vWkb.Names
                Dim vSheetName As String = ""
                If DMVBLibB.iString.StripWksName(vName.Name, vSheetName, True) <> dmPrintArea OrElse vSheetName <> vWks.Name Then Continue For
                Dim vRange As Excel.Range = vName.RefersToRange
                Dim vAddr As String = vWks.Name & "!" & vRange.Address(False, False)
                vLMs.Add(NewSrcLM(VBC.dmSrcFileTypeXLRanges, vWkb, vWkb.Name, vWkb.Path, "", "", vName.Name, vWks.Name & " " & dmPrintArea, vAddr, VBC.dmLocateOK))
            Next
        Next
        Return vLMs
    End Function

    Public Function SheetPrintAreaSrcLMsVar() As Object
        Dim vWks As Excel.Worksheet = TryCast(HostApp.ActiveSheet, Excel.Worksheet)
        If vWks Is Nothing Then Return New iSrcLMs
        Return PrintAreaSrcLMs(HostApp.ActiveWorkbook, {vWks})
    End Function

    Public Function BookPrintAreaSrcLMsVar() As Object
        If HostApp.ActiveWorkbook Is Nothing Then Return New iSrcLMs
        Return PrintAreaSrcLMs(HostApp.ActiveWorkbook, HostApp.ActiveWorkbook.Worksheets)
    End Function

    ''' <summary>
    ''' The landmark of what is selected: a group, the active chart or a range (Nothing for anything
    ''' else), named vNameToUse where given; a current destination's type is kept.
    ''' </summary>
    Public Function QuickGrabSrcLMVar(Optional vNameToUse As String = "", Optional vCurDestSrcLMVar As Object = Nothing) As Object
        Dim vWkb As Excel.Workbook = HostApp.ActiveWorkbook
        Dim vType As Integer
        Dim vAddr As String
        Dim vGroup As Excel.Shape = Nothing
        Dim vChart As Excel.Chart = ActiveChartOrNothing()
        Dim vRange As Excel.Range = TryCast(HostApp.Selection, Excel.Range)
        If GaldaTro.iShapeXL.TryGetGroupShapeFromSelection(vGroup) Then
            vType = VBC.dmSrcFileTypeXLGroups
            vAddr = GaldaTro.iShapeXL.ShapeNameSheetLevel(vGroup)
        ElseIf vChart IsNot Nothing Then
            vType = VBC.dmSrcFileTypeXLCharts
            vAddr = vChart.Parent.Parent.Name & "!" & vChart.Parent.Name
        ElseIf vRange IsNot Nothing Then
            vType = VBC.dmSrcFileTypeXLRanges
            vAddr = vRange.Worksheet.Name & "!" & vRange.Address(False, False)
        Else
            Return Nothing
        End If
        Dim vLM As iSrcLM = NewSrcLM(vType, vWkb, vWkb.Name, vWkb.Path, "", "", "", If(vNameToUse = "", vAddr, vNameToUse), vAddr, VBC.dmLocateOK)
        If vCurDestSrcLMVar IsNot Nothing Then vLM.DestType = CType(vCurDestSrcLMVar, iSrcLM).DestType
        Return vLM
    End Function

#End Region

#Region "Sends"

    ''' <summary>
    ''' Hands the selection to Word, which imports it as vDestinationType, once the windows and the
    ''' range pass their checks; each failed check tells the user.
    ''' </summary>
    Private Sub SendXlRangeToWord(vDestinationType As Integer, vTypeName As String, vSingleCell As Boolean)
        Using vEvntMgr As GaldaTro.iEventMgr = NewEventMgr()
            Try
                If mXLDLL.CheckForMultipleWnds() Then
                    DMVBLibB.iScreen.DMMsgBox("", mPL.LocateResultMsg(mXLDLL.LastXLErrLocateResult, mDOM.oDMVBLib.iConst2(False).dmSrcAppTypeXL, False, "", "", False, "", -1, False, False, ""), , mConst.dmPlainCaption())
                    Exit Sub
                End If
                Dim vRange = TryCast(HostApp.Selection, Excel.Range)
                If vRange Is Nothing OrElse (GaldaTro.iRange.DMCellCount(vRange) > 1) = vSingleCell Then
                    DMVBLibB.iScreen.DMMsgBox("", If(vSingleCell, "Please select a single cell", "Please select a range larger than one cell") & " to send to Microsoft Word as " & vTypeName & ".", , mConst.dmPlainCaption())
                    Exit Sub
                End If
                mDOM.CallWord().QuickGrabFromXL(New Object() {"", False, False, vDestinationType, False})
            Catch ex As Exception
                Logger.LogError("SendXlRangeToWord failed.", ex)
            End Try
        End Using
    End Sub

    Public Sub SendTableToWordAsPicture()
        SendXlRangeToWord(DMVBLibB.iVBLibConst2.dmDestDMShape, "a picture", False)
    End Sub
    Public Sub SendCellToWordAsText()
        SendXlRangeToWord(mDOM.oDMVBLib.iConst2(False).dmDestText, "text", True)
    End Sub
    Public Sub SendXLRangeToWordAsXLS()
        SendXlRangeToWord(DMVBLibB.iVBLibConst2.dmDestEmbXLS, "an embedded Excel spreadsheet", False)
    End Sub
    Public Sub SendXLRangeToWordAsXLC()
        SendXlRangeToWord(DMVBLibB.iVBLibConst2.dmDestEmbXLC, "an embedded Excel chart", False)
    End Sub
    Public Sub SendXLRangeToWordAsMSGraph()
        SendXlRangeToWord(DMVBLibB.iVBLibConst2.dmDestMSGraph, "an embedded MSGraph chart", False)
    End Sub

    ''' <summary>
    ''' Sends the selected chart to PowerPoint as a picture once it passes ShouldExportChart.
    ''' </summary>
    Public Sub SendChartToPPTAsPicture()
        Using vEvntMgr As GaldaTro.iEventMgr = NewEventMgr()
            Try
                If Not ShouldExportChart(mXLDLL.TargetApplication.PowerPoint.ToString()) Then Exit Sub
                If Not CanExportToPPT() Then Exit Sub
                mXLDLL.QuickGrab("", False, False, DMVBLibB.iVBLibConst2.dmDestDMShape, False)
            Catch ex As Exception
                Logger.LogError("SendChartToPPTAsPicture failed.", ex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' dmLocateOK when a chart is active; several Excel windows give the last Excel error code.
    ''' </summary>
    Public Function TestImportChartAsPicture() As Integer
        If mXLDLL.CheckForMultipleWnds Then Return mXLDLL.LastXLErrLocateResult
        If ActiveChartOrNothing() IsNot Nothing Then Return VBC.dmLocateOK
        Return VBC.dmLocateNoChartSel
    End Function

    ''' <summary>
    ''' Text takes one cell: more give dmLocateRangeSel.
    ''' </summary>
    Public Function TestImportCellAsText() As Integer
        Return TestImportTableBase(Function(vRange) If(GaldaTro.iRange.DMCellCount(vRange) > 1, VBC.dmLocateRangeSel, VBC.dmLocateOK))
    End Function

    ''' <summary>
    ''' Asks Word to build a tabbed table from the selection, with the layout given.
    ''' </summary>
    Public Function PromptToImportTabbedTableCalledFromXL(ByVal vHeaderRows As Integer, ByVal vMaxHeaderRows As Integer, ByVal vColSpacing As Integer, ByVal vFirstColWidthPercentage As Integer, ByVal vExistingTabStopsOffPage As Boolean) As Object
        Return mDOM.CallWord().BuildTabbedTableCalledFromXL(New Object() {vHeaderRows, vMaxHeaderRows, vColSpacing, vFirstColWidthPercentage, vExistingTabStopsOffPage})
    End Function

    Public Sub MakeTableOutline()
        mDOM.CallPPT().MakeTableOutline()
    End Sub

    ''' <summary>
    ''' Draws an unfilled box of vWidth by vHeight points, outlined in vColor, at the active cell: a
    ''' placeholder for an item to come.
    ''' </summary>
    Public Sub MakePlaceholderOutline(ByVal vWidth As Integer, ByVal vHeight As Integer, ByVal vColor As Integer)
        Dim vCell As Object = HostApp.ActiveCell
        Dim vShapes As Object = HostApp.ActiveSheet.Shapes
        Dim vBox As Object = vShapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle, vCell.Left, vCell.Top, vWidth, vHeight)
        vBox.Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
        vBox.Line.ForeColor.RGB = vColor
    End Sub

#End Region

#Region "Tables, colours and fonts"

    ''' <summary>
    ''' Runs the table formatting rules (the wizard) on the selected range.
    ''' </summary>
    Public Sub ApplyTableFormattingRules()
        Dim vRange = TryCast(HostApp.Selection, Excel.Range)
        If vRange Is Nothing Then
            DMVBLibB.iScreen.DMMsgBox("", dmNoRangeSel, , mConst.dmPlainCaption())
            Exit Sub
        End If
        Using vForm As New fWizard
            vForm.ValidateRange = vRange
            vForm.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Row headers spread over the first columns of the selection (an outline, one level a column)
    ''' are brought into its first column: each row's first text moves there, indented by the
    ''' column it came from, and the cells it came from are cleared.
    ''' </summary>
    Public Sub ConsolidateRowHeaders()
        Dim vRange = TryCast(HostApp.Selection, Excel.Range)
        If vRange Is Nothing OrElse vRange.Columns.Count < 2 Then Exit Sub
        For r = 1 To vRange.Rows.Count
            For c = 1 To vRange.Columns.Count
                Dim vCell As Excel.Range = vRange.Cells(r, c)
                If CStr(vCell.Text) = "" Then Continue For
                If c > 1 Then
                    vRange.Cells(r, 1).Value = vCell.Value
                    vRange.Cells(r, 1).IndentLevel = c - 1
                    vCell.Value = Nothing
                End If
                Exit For
            Next
        Next
    End Sub

    ''' <summary>
    ''' The standard colours (name, OLE colour) of StdColors.xml in the PresLink folder.
    ''' </summary>
    Private Shared Function StandardColors() As IEnumerable(Of String())
        Return iXML.ReadStdColorsFromXML(System.IO.Path.Combine(New iFileLocations().PresLinkLocalRootPath, dmFileStandardColorsXML))
    End Function

    ''' <summary>
    ''' The active workbook's palette takes the standard colours, from its first entry on.
    ''' </summary>
    Public Sub ApplyStandardColorPalette()
        Dim vColors = StandardColors()
        If vColors Is Nothing OrElse HostApp.ActiveWorkbook Is Nothing Then Exit Sub
        Dim vWkb As Object = HostApp.ActiveWorkbook
        Dim vIndex As Integer = 1
        For Each vColor In vColors.Take(56)
            vWkb.Colors(vIndex) = CInt(vColor(1))
            vIndex += 1
        Next
    End Sub

    ''' <summary>
    ''' Fills a colour menu with a button per standard colour (caption its name, tag its colour,
    ''' parameter the menu it is for), cleared first where asked.
    ''' </summary>
    Public Sub PopulateDMColorMenu(Optional ByVal vWhichMenu As Integer = 0, Optional ByVal vPopup As Object = Nothing, Optional ByVal vClearExisting As Boolean = False)
        If vPopup Is Nothing Then Exit Sub
        If vClearExisting Then
            For i As Integer = vPopup.Controls.Count To 1 Step -1
                vPopup.Controls(i).Delete()
            Next
        End If
        Const msoControlButton As Integer = 1
        Dim vColors = StandardColors()
        If vColors Is Nothing Then Exit Sub
        For Each vColor In vColors
            Dim vButton As Object = vPopup.Controls.Add(msoControlButton)
            vButton.Caption = vColor(0)
            vButton.Tag = vColor(1)
            vButton.Parameter = CStr(vWhichMenu)
        Next
    End Sub

    ''' <summary>
    ''' Colours the selection's borders, fill or text with vColor, which becomes the last colour used
    ''' of its kind; -1 takes the last colour used again.
    ''' </summary>
    Public Sub ApplyBorderColor(Optional ByVal vColor As Integer = -1)
        If vColor = -1 Then vColor = mPL.LastBorderColor() Else mPL.SetLastBorderColor(vColor)
        Dim vRange = TryCast(HostApp.Selection, Excel.Range)
        If vRange IsNot Nothing Then vRange.Borders.Color = vColor
    End Sub

    Public Sub ApplyFillColor(Optional ByVal vColor As Integer = -1)
        If vColor = -1 Then vColor = mPL.LastFillColor() Else mPL.SetLastFillColor(vColor)
        Dim vRange = TryCast(HostApp.Selection, Excel.Range)
        If vRange IsNot Nothing Then vRange.Interior.Color = vColor
    End Sub

    Public Sub ApplyTextColor(Optional ByVal vColor As Integer = -1)
        If vColor = -1 Then vColor = mPL.LastTextColor() Else mPL.SetLastTextColor(vColor)
        Dim vRange = TryCast(HostApp.Selection, Excel.Range)
        If vRange IsNot Nothing Then vRange.Font.Color = vColor
    End Sub

    ''' <summary>
    ''' Asks for one of the standard fonts (StandardFonts, a comma list; the last one chosen,
    ''' StandardFont, first) and keeps it; where it is applied directly, the selection, the sheet or
    ''' the whole file takes it.
    ''' </summary>
    Public Sub ApplyStandardFont()
        Dim vSelFont As String = CStr(fUserSettings.ReadSetting(dmRegStandardFont, HostApp.ActiveCell.Font.Name))
        Dim vStdFonts As String() = CStr(fUserSettings.ReadSetting(dmRegStandardFonts, vSelFont)).Split(","c).Select(Function(f) f.Trim()).ToArray()
        Dim vForm As New fStdFont(New IntPtr(HostApp.Hwnd), vStdFonts, vSelFont)
        vForm.Show(EvtaTra.Models.FormShowConstants.Modal)
        If Not vForm.DialogResult.GetValueOrDefault() OrElse vForm.QAcmbFont.SelectedItem Is Nothing Then Exit Sub
        Dim vFont As String = CStr(vForm.QAcmbFont.SelectedItem)
        fUserSettings.WriteSetting(dmRegStandardFont, vFont)
        If Not vForm.QAchkboxDirect.IsChecked.GetValueOrDefault() Then Exit Sub
        If vForm.QArbtnFile.IsChecked.GetValueOrDefault() Then
            For Each vWks As Excel.Worksheet In HostApp.ActiveWorkbook.Worksheets
                vWks.Cells.Font.Name = vFont
            Next
        ElseIf vForm.QArbtnSheet.IsChecked.GetValueOrDefault() Then
            HostApp.ActiveSheet.Cells.Font.Name = vFont
        Else
            HostApp.Selection.Font.Name = vFont
        End If
    End Sub

#End Region

End Class
