' Excel-side commands of the product: checks whether the selection can be imported, sends ranges,
' group shapes or CSV text to PowerPoint, loads a source workbook's shapes as landmarks, finds a
' chart's data sheet and clears the redo stack. A range send runs from a public Send method to a
' SendXlRangeToPPTWithDisabledEvents overload, which picks a validator and holds a
' GaldaTro.iEventMgr. It then reaches SendXlRangeToPPT, which checks the windows, the range and
' PowerPoint before calling mXLDLL.QuickGrab. The TestImport methods return locate codes instead
' of showing messages. The methods lean on mDOM's library handles, which NewPublic sets.
Imports EvtaTra
Imports EvtaTra.Utilities
Imports System.ComponentModel.Composition
Imports System.Dynamic
Imports DMCoiCom
Imports DMUtilities.CodeTimers

Imports Microsoft.Office.Interop.Excel
Imports BelreVo.Utilities.Office
Imports BelreVo.UtilityServices.ComProxy.ExcelRangeExpansionServiceDotNet
Imports BelreVo.UtilityServices.Atlas.DotNet

Partial Public Class iGlobal
    ''' <summary>
    ''' Finds a chart's data sheet by name: a chart named Sales maps to the sheet Sales DATA in the
    ''' chart's parent workbook. Any failure is logged and gives Nothing. This includes a Nothing
    ''' chart, whose ArgumentNullException is caught here, and a missing sheet of that name.
    ''' </summary>
    Private Function ChartSourceSheetByName(targetChart As Microsoft.Office.Interop.Excel.Chart) As Microsoft.Office.Interop.Excel.Worksheet
        Try
            If targetChart Is Nothing Then Throw New ArgumentNullException("targetChart")
            Const DataSuffix As String = " DATA"
            Dim wkb As Microsoft.Office.Interop.Excel.Workbook = mDOM.oDMXLLib.iChartXL2(False).ParentWorkbook(targetChart)
            Dim dataSheetName = targetChart.Name & DataSuffix
            Logger.LogDebug($"Getting chart source wks using chart name '{dataSheetName}'")
            Return wkb.Worksheets.Item(dataSheetName)
        Catch ex As Exception
            Logger.LogError("Failed to get chart source wks using chart name", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds one landmark to vSrcFile.SrcLMs for each shape GaldaTro.iShapeXL.AllShapes returns from
    ''' the source workbook, passing onlyLoadGroupShapes on to it. An exception stops the loop and
    ''' is only logged, so landmarks added before it stay in the list.
    ''' </summary>
    Private Shared Sub LoadGroupLMs(vSrcFile As DMVBLibB.iSrcFile, Optional onlyLoadGroupShapes As Boolean = False)
        Try
            Dim vGetSrcWkbMD As New GaldaTro.WkbData.GetSourceWkbMetadata
            ' vGetSrcWkbMD goes into GetSourceWkb and its LocateResult is read for every shape
            ' below. A workbook that cannot be got ends the load with nothing added.
            Dim objxlWorkbook As Microsoft.Office.Interop.Excel.Workbook = mDOM.oDMXLLib.iWorkbook2(False).GetSourceWkb(vSrcFile.FileName, vSrcFile.PathActive, vSrcFile.FileUID, True, vGetSrcWkbMD)
            If objxlWorkbook Is Nothing Then Exit Sub

            Dim vAllShapes As IEnumerable(Of Microsoft.Office.Interop.Excel.Shape) = GaldaTro.iShapeXL.AllShapes(objxlWorkbook, onlyLoadGroupShapes)
            If vAllShapes Is Nothing Then Exit Sub
            For Each vShape As Microsoft.Office.Interop.Excel.Shape In vAllShapes
                Dim vMS As New DMVBLibB.iSrcLM
                vMS.FileType = mDOM.oDMVBLib.iConst2(False).dmSrcFileTypeXLGroups
                vMS.FileUID = vSrcFile.FileUID
                vMS.FileName = vSrcFile.FileName
                vMS.Path = vSrcFile.PathActive
                vMS.FileDescrip = vSrcFile.Description
                Dim vWks As Microsoft.Office.Interop.Excel.Worksheet = GaldaTro.iShapeXL.GetWorksheetFromShape(vShape)
                vMS.DMSheetSlide = mDOM.oDMXLLib.iWorksheet(False).AssignDMWksName(vWks, mConst.DirtyTagName)
                vMS.NameConcat = vShape.Name
                vMS.Friendly = vMS.NameConcat
                vMS.AddrActual = GaldaTro.iShapeXL.ShapeNameSheetLevel(vShape)
                vMS.AddrAdjusted = vMS.AddrActual

                ' Round-trip check: the shape is looked up again from its own sheet-level address.
                ' Only when that finds the same object (Is compares references) is the landmark
                ' marked dmLocateOK.
                Dim vTestShape As Microsoft.Office.Interop.Excel.Shape
                vTestShape = GaldaTro.iShapeXL.ShapeFromAddr(objxlWorkbook, vMS.AddrActual)
                If vTestShape Is vShape Then
                    vMS.LocateResult = mDOM.oDMVBLib.iConst2(False).dmLocateOK
                Else
                    vMS.LocateResult = mDOM.oDMVBLib.iConst2(False).dmLocateLandmarkNA
                End If
                ' The overrides run in order and each later one wins: an old-version workbook
                ' result, then a read-only workbook with unsaved changes, then, only for a result
                ' still below zero, a shape on a hidden sheet.
                If vGetSrcWkbMD.LocateResult = mDOM.oDMVBLib.iConst2(False).dmLocateOKButOldVers Then
                    vMS.LocateResult = vGetSrcWkbMD.LocateResult
                End If
                If mDOM.oDMXLLib.iWorkbook(False).FileIsReadOnly(objxlWorkbook) And Not objxlWorkbook.Saved Then
                    vMS.LocateResult = mDOM.oDMVBLib.iConst2(False).dmLocateReadOnly
                End If
                If vMS.LocateResult < 0 Then
                    If GaldaTro.iShapeXL.IsShapeOnHiddenWorksheet(vShape) Then vMS.LocateResult = mDOM.oDMVBLib.iConst2(False).dmLocateOnHiddenWks
                End If
                vSrcFile.SrcLMs.Add(vMS)
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the last Excel error code when several windows are open, and dmLocateOK when the
    ''' selection is a group shape. Otherwise, or after a logged exception, it returns
    ''' dmLocateNoGroupSel.
    ''' </summary>
    Public Function TestImportGroupAsPicture() As Integer
        Using vEvntMgr As GaldaTro.iEventMgr = NewEventMgr()
            Try
                If mXLDLL.CheckForMultipleWnds Then Return mXLDLL.LastXLErrLocateResult
                Dim group As Microsoft.Office.Interop.Excel.Shape = Nothing
                If GaldaTro.iShapeXL.TryGetGroupShapeFromSelection(group) Then Return mDOM.oDMVBLib.iConst2(False).dmLocateOK
            Catch ex As Exception
                Logger.LogError("TestImportGroupAsPicture failed.", ex)
            End Try
        End Using
        Return mDOM.oDMVBLib.iConst2(False).dmLocateNoGroupSel
    End Function

    ''' <summary>
    ''' Judges a selected range and returns a locate code; TestImportTableBase calls it only with a
    ''' range that is not Nothing.
    ''' </summary>
    Public Delegate Function EvaluateValidRangeCode(vRange As Microsoft.Office.Interop.Excel.Range) As Integer
    Public Function TestImportTableAsPicture() As Integer
        Return TestImportTableBase(AddressOf GetValidRangeCheckCodeForPicture)
    End Function
    Public Function TestImportTableAsPptTable() As Integer
        Return TestImportTableBase(AddressOf GetValidRangeCheckCodeForPptTable)
    End Function
    ''' <summary>
    ''' Needs more than one cell by GaldaTro.iRange.DMCellCount; a single cell gives
    ''' dmLocateSingleCellSel.
    ''' </summary>
    Private Function GetValidRangeCheckCodeForPicture(vRange As Microsoft.Office.Interop.Excel.Range) As Integer
        If GaldaTro.iRange.DMCellCount(vRange) > 1 Then Return mDOM.oDMVBLib.iConst2(False).dmLocateOK
        Return mDOM.oDMVBLib.iConst2(False).dmLocateSingleCellSel
    End Function
    ''' <summary>
    ''' Needs two or more rows, so A1:D1 gives dmLocateSingleRowSel while A1:A2 passes.
    ''' </summary>
    Private Function GetValidRangeCheckCodeForPptTable(vRange As Microsoft.Office.Interop.Excel.Range) As Integer
        If vRange.Rows.Count >= 2 Then Return mDOM.oDMVBLib.iConst2(False).dmLocateOK
        Return mDOM.oDMVBLib.iConst2(False).dmLocateSingleRowSel
    End Function

    ''' <summary>
    ''' ShouldExportGroup shows the user why a send stops; otherwise QuickGrab runs with destination
    ''' dmDestDMShape. Errors are only logged.
    ''' </summary>
    Public Sub SendGroupToPPTAsPicture()
        Using vEvntMgr As GaldaTro.iEventMgr = NewEventMgr()
            Try
                If Not ShouldExportGroup(mXLDLL.TargetApplication.PowerPoint.ToString()) Then Exit Sub
                Dim vOrigSelectionDir As String = ""
                Dim vShowGraphAlert As Boolean = False
                Dim vTimeoutSkip As Boolean = False
                Dim vDestinationType As Integer = DMVBLibB.iVBLibConst2.dmDestDMShape
                Dim vSkipPrompt As Boolean = False
                mXLDLL.QuickGrab(vOrigSelectionDir, vShowGraphAlert, vTimeoutSkip, vDestinationType, vSkipPrompt)
            Catch ex As Exception
                Logger.LogError("SendGroupToPPTAsPicture failed.", ex)
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Shows a message and returns False when several Excel windows are open or the selection is
    ''' not a group shape. The same window check and message appear in ShouldExportChart and
    ''' SendXlRangeToPPT.
    ''' </summary>
    Public Shared Function ShouldExportGroup(vTargetApp As String) As Boolean
        If mXLDLL.CheckForMultipleWnds() Then
            DMVBLibB.iScreen.DMMsgBox("", mPL.LocateResultMsg(mXLDLL.LastXLErrLocateResult, mDOM.oDMVBLib.iConst2(False).dmSrcAppTypeXL, False, "", "", False, "", -1, False, False, ""), , mConst.dmPlainCaption())
            Return False
        End If

        Dim group As Microsoft.Office.Interop.Excel.Shape = Nothing
        If Not GaldaTro.iShapeXL.TryGetGroupShapeFromSelection(group) Then
            DMVBLibB.iScreen.DMMsgBox("", mDOM.oDMVBLib.iConst(False).dmExportShapeIsNotAGroup, , mConst.dmPlainCaption())
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' The window check shows its own message, but a False from GaldaTro.iChartXL.IsSelectionValid
    ''' returns False with no message from this method.
    ''' </summary>
    Public Shared Function ShouldExportChart(vTargetApp As String) As Boolean
        If mXLDLL.CheckForMultipleWnds() Then
            DMVBLibB.iScreen.DMMsgBox("", mPL.LocateResultMsg(mXLDLL.LastXLErrLocateResult, mDOM.oDMVBLib.iConst2(False).dmSrcAppTypeXL, False, "", "", False, "", -1, False, False, ""), , mConst.dmPlainCaption())
            Return False
        End If

        If Not GaldaTro.iChartXL.IsSelectionValid(vTargetApp) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Each Send method passes a destination code and a name used in messages. Text needs a single
    ''' cell and a PowerPoint table needs more than one row. The others fall back to the
    ''' more-than-one-cell check of ValidRangeCountForTableExport.
    ''' </summary>
    Public Sub SendCellToPPTAsText()
        SendXlRangeToPPTWithDisabledEvents(mDOM.oDMVBLib.iConst2(False).dmDestText, "text", AddressOf ValidRangeCountForTextExport)
    End Sub

    Public Sub SendXLRangeToPPTAsPicture()
        SendXlRangeToPPTWithDisabledEvents(DMVBLibB.iVBLibConst2.dmDestDMShape, "a picture")
    End Sub

    Public Sub SendXLRangeToPPTAsXLS()
        SendXlRangeToPPTWithDisabledEvents(DMVBLibB.iVBLibConst2.dmDestEmbXLS, "an embedded Excel spreadsheet")
    End Sub
    Public Sub SendXLRangeToPPTAsPPTTable()
        SendXlRangeToPPTWithDisabledEvents(DMVBLibB.iVBLibConst2.dmDestPowerPointTable, "a PowerPoint table", AddressOf ValidRangeCountForPptTableExport)
    End Sub
    Public Sub SendXLRangeToPPTAsXLC()
        SendXlRangeToPPTWithDisabledEvents(DMVBLibB.iVBLibConst2.dmDestEmbXLC, "an embedded Excel chart")
    End Sub
    Public Sub SendXLRangeToPPTAsMSGraph()
        SendXlRangeToPPTWithDisabledEvents(DMVBLibB.iVBLibConst2.dmDestMSGraph, "an embedded MSGraph chart")
    End Sub

    ''' <summary>
    ''' Converts the selection straight to CSV, with none of the window, range or PowerPoint checks
    ''' the other sends make. A selection that is not a range cannot be converted, and any exception
    ''' is only logged as a warning.
    ''' </summary>
    Public Sub SmartFitToPPT()
        Try
            ' Use CSV representation of range for interoperation with Pitch/Flair
            Dim csv As String = PitchFlair.PitchFlairUtils.ConvertRangeToCsv(HostApp.Selection)
            SendCSVToPPT(csv)
        Catch ex As Exception
            Logger.LogWarning(ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Hands the text to mXLDLL.SendToPPT unchanged.
    ''' </summary>
    Public Sub SendCSVToPPT(csv As String)
        mXLDLL.SendToPPT(csv)
    End Sub

    ''' <summary>
    ''' Overload without a validator: uses ValidRangeCountForTableExport, which needs more than one
    ''' cell.
    ''' </summary>
    Private Sub SendXlRangeToPPTWithDisabledEvents(vDestinationType As Integer, vTypeName As String)
        Dim vValidateRange As ValidRangeCountDelegate = AddressOf ValidRangeCountForTableExport
        SendXlRangeToPPTWithDisabledEvents(vDestinationType, vTypeName, vValidateRange)
    End Sub

    ''' <summary>
    ''' The event manager lives for the whole send and is disposed afterwards, even when
    ''' SendXlRangeToPPT exits early.
    ''' </summary>
    Private Sub SendXlRangeToPPTWithDisabledEvents(vDestinationType As Integer, vTypeName As String, vValidateRange As ValidRangeCountDelegate)
        Using vEvntMgr As New GaldaTro.iEventMgr()
            SendXlRangeToPPT(vDestinationType, vTypeName, vValidateRange)
        End Using
    End Sub

    ''' <summary>
    ''' Returns True to go on. Each validator shows its own message when the size check fails, so
    ''' the caller just exits on False.
    ''' </summary>
    Private Delegate Function ValidRangeCountDelegate(vRange As Microsoft.Office.Interop.Excel.Range, vTypeName As String) As Boolean

    ''' <summary>
    ''' One cell or fewer fails. Sending only A1 as a picture shows the message ending in "as a
    ''' picture."
    ''' </summary>
    Private Function ValidRangeCountForTableExport(vRange As Microsoft.Office.Interop.Excel.Range, vTypeName As String) As Boolean
        If GaldaTro.iRange.DMCellCount(vRange) <= 1 Then
            DMVBLibB.iScreen.DMMsgBox("", "Please select a range larger than one cell to send to Microsoft PowerPoint as " & vTypeName & ".", , mConst.dmPlainCaption())
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The reverse of the table check: more than one cell fails, so A1 passes and A1:B1 is refused.
    ''' </summary>
    Private Function ValidRangeCountForTextExport(vRange As Microsoft.Office.Interop.Excel.Range, vTypeName As String) As Boolean
        If GaldaTro.iRange.DMCellCount(vRange) > 1 Then
            DMVBLibB.iScreen.DMMsgBox("", "Please select a single cell to send to Microsoft PowerPoint as text.", , mConst.dmPlainCaption())
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads HostApp.Selection rather than vRange; in SendXlRangeToPPT, vRange is that same
    ''' selection cast to a range. An exception is logged and refuses the send with no message.
    ''' </summary>
    Private Function ValidRangeCountForPptTableExport(vRange As Microsoft.Office.Interop.Excel.Range, vTypeName As String) As Boolean
        Try
            If Not HostApp.Selection.Rows.Count > 1 Then
                DMVBLibB.iScreen.DMMsgBox("", "Please select a range larger than one row to send to Microsoft PowerPoint as PowerPoint Table.", , mConst.dmPlainCaption())
                Return False
            End If
            Return True

        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A new event manager for one task; the caller disposes it.
    ''' </summary>
    Private Shared Function NewEventMgr() As GaldaTro.iEventMgr
        Return New GaldaTro.iEventMgr()
    End Function

    ''' <summary>
    ''' Several Excel windows give the last Excel error code; a range selection is judged by
    ''' vEvaluate; anything else, or an error, gives dmLocateNoRangeSel.
    ''' </summary>
    Private Function TestImportTableBase(vEvaluate As EvaluateValidRangeCode) As Integer
        Using vEvntMgr As GaldaTro.iEventMgr = NewEventMgr()
            Try
                If mXLDLL.CheckForMultipleWnds Then Return mXLDLL.LastXLErrLocateResult
                ' TryCast gives Nothing when a shape or chart is selected, so those fall through
                ' to dmLocateNoRangeSel without calling vEvaluate.
                Dim vRange = TryCast(HostApp.Selection, Microsoft.Office.Interop.Excel.Range)
                If vRange IsNot Nothing Then Return vEvaluate(vRange)
            Catch ex As Exception
                Logger.LogError("TestImportTableBase failed.", ex)
            End Try
        End Using
        Return DMVBLibB.mConst.dmLocateNoRangeSel
    End Function

    ''' <summary>
    ''' Sends the selected range to PowerPoint as vDestinationType once the windows, the range and
    ''' PowerPoint pass their checks; each failed check tells the user.
    ''' </summary>
    Private Sub SendXlRangeToPPT(vDestinationType As Integer, vTypeName As String, vValidateRange As ValidRangeCountDelegate)
        Try
            If mXLDLL.CheckForMultipleWnds() Then
                DMVBLibB.iScreen.DMMsgBox("", mPL.LocateResultMsg(mXLDLL.LastXLErrLocateResult, mDOM.oDMVBLib.iConst2(False).dmSrcAppTypeXL, False, "", "", False, "", -1, False, False, ""), , mConst.dmPlainCaption())
                Exit Sub
            End If
            Dim vRange = TryCast(HostApp.Selection, Microsoft.Office.Interop.Excel.Range)
            If vRange Is Nothing Then
                DMVBLibB.iScreen.DMMsgBox("", "Please select a range to send to Microsoft PowerPoint as " & vTypeName & ".", , mConst.dmPlainCaption())
                Exit Sub
            End If
            If Not vValidateRange(vRange, vTypeName) Then Exit Sub
            ' The checks run in order: windows, range selection, size, then PowerPoint. A bad
            ' selection is reported before PowerPoint is probed.
            If Not CanExportToPPT() Then Exit Sub
            mXLDLL.QuickGrab("", False, False, vDestinationType, False)
        Catch ex As Exception
            Logger.LogError("SendXlRangeToPPT failed.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The first check shows the busy-or-closed message. TargetAppReady with the PowerPoint code
    ''' runs the same mPPA.CanSendToPPT(mPPA.GetOpenPPT) check again and returns False without a
    ''' message.
    ''' </summary>
    Private Function CanExportToPPT() As Boolean
        If Not mPPA.CanSendToPPT(mPPA.GetOpenPPT) Then
            DMVBLibB.iScreen.DMMsgBox("", "PowerPoint is busy or not open or has no open slides.", MsgBoxStyle.Exclamation, mConst.dmPlainCaption())
            Return False
        End If
        If Not mDOM.TargetAppReady(mDOM.oDMVBLib.iConst(False).dmOfficeAppPPT) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Calls ClearHyperlinks on the first cell of the first workbook's first worksheet that has no
    ''' hyperlinks, then stops; when A1 has none, that is A1. With no worksheets it returns at once.
    ''' With no open workbook, Item(1) throws and the error is logged.
    ''' </summary>
    Public Shared Sub ClearRedoStack()
        Try
            Dim wbk As Microsoft.Office.Interop.Excel.Workbook
            wbk = HostApp.Workbooks.Item(1)
            Dim wks As Microsoft.Office.Interop.Excel.Worksheet = Nothing
            If wbk.Worksheets.Count > 0 Then
                wks = wbk.Worksheets.Item(1)
            End If
            If wks Is Nothing Then Return

            For Each c As Microsoft.Office.Interop.Excel.Range In wks.Cells
                If c.Hyperlinks.Count = 0 Then
                    c.ClearHyperlinks()
                    Return
                End If
            Next
        Catch ex As Exception
            Try
                ' If building the detailed message fails, both the original exception and the
                ' logging exception are logged on their own.
                Dim innerCalls As List(Of String) = GlobalExtensions.GetInnerMostCalls(ex, 3)
                Dim callStack As String = String.Join(" ", innerCalls)
                Logger.LogError(String.Format("ClearRedoStack: Exception stack '{0}' ... : ", callStack), ex, 4)
            Catch logEx As Exception
                Logger.LogError(ex)
                Logger.LogError(logEx)
            End Try
        End Try
    End Sub
End Class
