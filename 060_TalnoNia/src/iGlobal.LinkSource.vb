Option Strict Off
Option Explicit On

Imports EvtaTra.Utilities
Imports DMVBLibB
Imports VBC = DMVBLibB.mConst
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The Excel side of presentation linking that the dispatcher hands on: the sources PowerPoint and
''' Word locate, read, copy and close when they update a linked item. A source is named by its
''' workbook (name, folder, file id) and its sheet-level address ("Sheet1!A1:C4", "Sheet1!Chart 1");
''' a landmark is a range name in that workbook, and where it still exists it wins over the address.
''' </summary>
Partial Public Class iGlobal

#Region "Locating sources"

    ''' <summary>
    ''' The source workbook, open already or opened now (read only where vReadOnly); rResult is
    ''' dmLocateOK, the metadata's result, or dmLocateFileNA when it cannot be had.
    ''' </summary>
    Private Shared Function SourceWkb(vFileName As String, vPath As String, vFileID As Object, vReadOnly As Boolean, ByRef rResult As Integer) As Excel.Workbook
        Dim vMD As New GaldaTro.WkbData.GetSourceWkbMetadata
        Dim vWkb As Excel.Workbook = mDOM.oDMXLLib.iWorkbook2(False).GetSourceWkb(vFileName, vPath, If(vFileID, ""), vReadOnly, vMD)
        If vWkb Is Nothing Then
            rResult = VBC.dmLocateFileNA
        ElseIf vMD.LocateResult <> 0 Then
            rResult = vMD.LocateResult
        Else
            rResult = VBC.dmLocateOK
        End If
        Return vWkb
    End Function

    ''' <summary>
    ''' The sheet-level address a landmark (range name) of vWkb refers to now, or "" when it has none.
    ''' </summary>
    Private Shared Function LandmarkAddr(vWkb As Excel.Workbook, vLandmark As String) As String
        If vWkb Is Nothing OrElse String.IsNullOrEmpty(vLandmark) Then Return ""
        Try
            Dim vRange As Excel.Range = vWkb.Names.Item(vLandmark).RefersToRange
            Return vRange.Worksheet.Name & "!" & vRange.Address(False, False)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The range of vWkb at a sheet-level address, or Nothing.
    ''' </summary>
    Private Shared Function SourceRange(vWkb As Excel.Workbook, vSheetLevelAddr As String) As Excel.Range
        If vWkb Is Nothing Then Return Nothing
        Return GaldaTro.iRange.RangeFromAddr(vWkb.Application, vWkb.Name, vSheetLevelAddr)
    End Function

    ''' <summary>
    ''' The chart (or group) shape of vWkb at "Sheet!Shape name", or Nothing.
    ''' </summary>
    Private Shared Function SourceShape(vWkb As Excel.Workbook, vSheetLevelAddr As String) As Excel.Shape
        If vWkb Is Nothing Then Return Nothing
        Return GaldaTro.iShapeXL.ShapeFromAddr(vWkb, vSheetLevelAddr)
    End Function

    ''' <summary>
    ''' A landmark for one located item: where it is and how it was found.
    ''' </summary>
    Private Shared Function NewSrcLM(vFileType As Integer, vWkb As Excel.Workbook, vFileName As String, vPath As String, vFileID As Object, vDMWksName As String, vLandmark As String, vFriendly As String, vAddr As String, vResult As Integer) As iSrcLM
        Dim vLM As New iSrcLM
        vLM.FileType = vFileType
        vLM.FileName = If(vWkb Is Nothing, vFileName, vWkb.Name)
        vLM.Path = If(vWkb Is Nothing, vPath, vWkb.Path)
        vLM.FileUID = If(vFileID Is Nothing, "", CStr(vFileID))
        vLM.DMSheetSlide = vDMWksName
        vLM.NameConcat = vLandmark
        vLM.Friendly = vFriendly
        vLM.AddrActual = vAddr
        vLM.AddrAdjusted = vAddr
        vLM.LocateResult = vResult
        Return vLM
    End Function

    ''' <summary>
    ''' Shows an item: its workbook and sheet come to the front and the item is selected.
    ''' </summary>
    Private Shared Sub ActivateItem(vWkb As Excel.Workbook, vSheet As Excel.Worksheet, vItem As Object)
        vWkb.Activate()
        vSheet.Activate()
        vItem.Select()
    End Sub

    ''' <summary>
    ''' Locates a linked range: by its landmark where that name still exists, else by vAddrActual.
    ''' vActivate other than 0 shows it. The result is an iSrcLM whose LocateResult says how it went.
    ''' </summary>
    Public Function LocateSourceRangeA(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, ByVal vDMWksName As String, ByVal vLandmark As String, ByVal vLMFriendly As String, ByVal vAddrActual As String, ByVal vAddrAdjusted As String, ByVal vReadOnly As Boolean, ByVal vActivate As Integer, ByVal vTagIfUntagged As Boolean) As Object
        Dim vResult As Integer
        Dim vWkb As Excel.Workbook = SourceWkb(vFileName, vPath, vFileID, vReadOnly, vResult)
        Dim vAddr As String = LandmarkAddr(vWkb, vLandmark)
        If vAddr = "" Then vAddr = If(String.IsNullOrEmpty(vAddrAdjusted), vAddrActual, vAddrAdjusted)
        Dim vRange As Excel.Range = If(vWkb Is Nothing, Nothing, SourceRange(vWkb, vAddr))
        If vWkb IsNot Nothing AndAlso vRange Is Nothing Then vResult = VBC.dmLocateLandmarkNA
        If vRange IsNot Nothing Then
            If vTagIfUntagged Then vDMWksName = mDOM.oDMXLLib.iWorksheet(False).AssignDMWksName(vRange.Worksheet, mConst.DirtyTagName)
            If vActivate <> 0 Then ActivateItem(vWkb, vRange.Worksheet, vRange)
        End If
        Return NewSrcLM(VBC.dmSrcFileTypeXLRanges, vWkb, vFileName, vPath, vFileID, vDMWksName, vLandmark, vLMFriendly, vAddr, vResult)
    End Function

    ''' <summary>
    ''' Locates a linked chart or group shape by its landmark or its "Sheet!Shape" address.
    ''' </summary>
    Public Function LocateSourceShapeA(ByVal vFileType As Integer, ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, ByVal vDMWksName As String, ByVal vLandmark As String, ByVal vLMFriendly As String, ByVal vSheetLevelAddr As String, ByVal vReadOnly As Boolean, ByVal vActivate As Boolean, ByVal vTagIfUntagged As Boolean) As Object
        Dim vResult As Integer
        Dim vWkb As Excel.Workbook = SourceWkb(vFileName, vPath, vFileID, vReadOnly, vResult)
        Dim vShape As Excel.Shape = If(vWkb Is Nothing, Nothing, SourceShape(vWkb, vSheetLevelAddr))
        If vWkb IsNot Nothing AndAlso vShape Is Nothing Then vResult = VBC.dmLocateLandmarkNA
        If vShape IsNot Nothing Then
            Dim vWks As Excel.Worksheet = GaldaTro.iShapeXL.GetWorksheetFromShape(vShape)
            If vTagIfUntagged Then vDMWksName = mDOM.oDMXLLib.iWorksheet(False).AssignDMWksName(vWks, mConst.DirtyTagName)
            If vActivate Then ActivateItem(vWkb, vWks, vShape)
        End If
        Return NewSrcLM(vFileType, vWkb, vFileName, vPath, vFileID, vDMWksName, vLandmark, vLMFriendly, vSheetLevelAddr, vResult)
    End Function

    ''' <summary>
    ''' Locates a linked workbook: an iSrcFile whose LocateResultFileLevel says whether it was found.
    ''' </summary>
    Public Function LocateSourceFileA(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, Optional ByVal vReadOnly As Boolean = False) As Object
        Dim vResult As Integer
        Dim vWkb As Excel.Workbook = SourceWkb(vFileName, vPath, vFileID, vReadOnly, vResult)
        Dim vFile As New iSrcFile
        vFile.AppType = mDOM.oDMVBLib.iConst2(False).dmSrcAppTypeXL
        vFile.FileName = If(vWkb Is Nothing, vFileName, vWkb.Name)
        vFile.PathActive = If(vWkb Is Nothing, vPath, vWkb.Path)
        vFile.FileUID = If(vFileID Is Nothing, "", CStr(vFileID))
        vFile.LocateResultFileLevel = vResult
        Return vFile
    End Function

    ''' <summary>
    ''' Locates each landmark of vSrcLMsVar that belongs to the file and adds it to the file's
    ''' SrcLMs; returns the file.
    ''' </summary>
    Public Function LoadLMsToSrcFileVar(ByVal vSrcFileVar As Object, ByVal vSrcLMsVar As Object) As Object
        Dim vFile As iSrcFile = vSrcFileVar
        If vSrcLMsVar IsNot Nothing Then
            For Each vLM As iSrcLM In vSrcLMsVar
                If Not String.Equals(vLM.FileName, vFile.FileName, StringComparison.OrdinalIgnoreCase) Then Continue For
                If vLM.FileType = VBC.dmSrcFileTypeXLRanges Then
                    vFile.SrcLMs.Add(LocateSourceRangeA(vFile.FileName, vFile.PathActive, vFile.FileUID, vLM.DMSheetSlide, vLM.NameConcat, vLM.Friendly, vLM.AddrActual, vLM.AddrAdjusted, True, 0, False))
                Else
                    vFile.SrcLMs.Add(LocateSourceShapeA(vLM.FileType, vFile.FileName, vFile.PathActive, vFile.FileUID, vLM.DMSheetSlide, vLM.NameConcat, vLM.Friendly, vLM.AddrActual, True, False, False))
                End If
            Next
        End If
        vFile.LoadedLMs = True
        Return vFile
    End Function

    ''' <summary>
    ''' Locates each file of vFilesVar again (and its landmarks when vLoadLMs); returns the files.
    ''' </summary>
    Public Function RefreshFileVarA(ByVal vFilesVar As Object, ByVal vLoadLMs As Boolean, Optional vSrcLMsVar As Object = Nothing) As Object
        For Each vFile As iSrcFile In vFilesVar
            Dim vFound As iSrcFile = LocateSourceFileA(vFile.FileName, vFile.PathActive, vFile.FileUID, True)
            vFile.LocateResultFileLevel = vFound.LocateResultFileLevel
            If vLoadLMs AndAlso vFound.LocateResultFileLevel = VBC.dmLocateOK Then LoadLMsToSrcFileVar(vFile, vSrcLMsVar)
        Next
        Return vFilesVar
    End Function

    ''' <summary>
    ''' The text a linked cell shows, or Nothing when it cannot be located.
    ''' </summary>
    Public Function GetCellText(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String) As Object
        Dim vResult As Integer
        Dim vRange As Excel.Range = SourceRange(SourceWkb(vWkbName, vPath, vFileID, True, vResult), vSheetLevelAddr)
        If vRange Is Nothing Then Return Nothing
        Return CStr(vRange.Cells(1, 1).Text)
    End Function

    ''' <summary>
    ''' Brings a linked range, chart or group into view; False when it cannot be located.
    ''' </summary>
    Public Function ActivateOpenItem(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByVal vIsRange As Boolean) As Boolean
        Try
            Dim vResult As Integer
            Dim vWkb As Excel.Workbook = SourceWkb(vWkbName, vPath, vFileID, False, vResult)
            If vIsRange Then
                Dim vRange As Excel.Range = SourceRange(vWkb, vSheetLevelAddr)
                If vRange Is Nothing Then Return False
                ActivateItem(vWkb, vRange.Worksheet, vRange)
            Else
                Dim vShape As Excel.Shape = SourceShape(vWkb, vSheetLevelAddr)
                If vShape Is Nothing Then Return False
                ActivateItem(vWkb, GaldaTro.iShapeXL.GetWorksheetFromShape(vShape), vShape)
            End If
            Return True
        Catch ex As Exception
            Logger.LogError("ActivateOpenItem failed.", ex)
            Return False
        End Try
    End Function

    Public Function ActivateOpenShape(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String) As Boolean
        Return ActivateOpenItem(vWkbName, vSheetLevelAddr, vPath, vFileID, False)
    End Function

    ''' <summary>
    ''' Closes an open workbook by name (a full name is cut to its file name) without saving.
    ''' </summary>
    Public Sub CloseOpenWkb(ByVal vWkbName As String)
        If String.IsNullOrEmpty(vWkbName) Then Exit Sub
        Dim vWkb As Excel.Workbook = GaldaTro.SafeXLCalls.TryGetWorkbook(HostApp, System.IO.Path.GetFileName(vWkbName))
        If vWkb IsNot Nothing Then vWkb.Close(False)
    End Sub

    ''' <summary>
    ''' Ends an update from a source: Excel's calculation and alerts are set back to vXLCalc and
    ''' vXLAlerts; unless vJustResetCalcs, the source (saved first where its calculation changed and
    ''' vXLSaveCalc) and the blank workbook opened beside it are closed.
    ''' </summary>
    Public Sub CloseSource(ByVal vFileName As String, ByVal vBlankName As String, ByVal vXLCalc As Integer, ByVal vXLAlerts As Boolean, ByVal vXLSaveCalc As Boolean, ByVal vChangedCalcs As Boolean, ByVal vJustResetCalcs As Boolean)
        If vXLCalc <> 0 Then HostApp.Calculation = CType(vXLCalc, Excel.XlCalculation)
        HostApp.DisplayAlerts = vXLAlerts
        If vJustResetCalcs Then Exit Sub
        Dim vWkb As Excel.Workbook = GaldaTro.SafeXLCalls.TryGetWorkbook(HostApp, vFileName)
        If vWkb IsNot Nothing Then
            If vXLSaveCalc AndAlso vChangedCalcs AndAlso Not vWkb.ReadOnly Then vWkb.Save()
            vWkb.Close(False)
        End If
        CloseOpenWkb(vBlankName)
    End Sub

    ''' <summary>
    ''' Hides the windows of an open source workbook again after an update showed it.
    ''' </summary>
    Public Sub ReHideSrcFile(ByVal vFileName As String)
        Dim vWkb As Excel.Workbook = GaldaTro.SafeXLCalls.TryGetWorkbook(HostApp, vFileName)
        If vWkb Is Nothing Then Exit Sub
        For Each vWnd As Excel.Window In vWkb.Windows
            vWnd.Visible = False
        Next
    End Sub

    ''' <summary>
    ''' The number of range names in the active workbook.
    ''' </summary>
    Public Function TotalNames() As Integer
        If HostApp.ActiveWorkbook Is Nothing Then Return 0
        Return HostApp.ActiveWorkbook.Names.Count
    End Function

    ''' <summary>
    ''' For each workbook name given, the sheet-level address of what is selected in it (its active
    ''' sheet's selection), or "" where it is not open.
    ''' </summary>
    Public Function SelectionAddrs(ByVal vSrcFileNames As Object) As Object
        Dim vAddrs As New List(Of String)
        For Each vName In vSrcFileNames
            Dim vAddr As String = ""
            Dim vWkb As Excel.Workbook = GaldaTro.SafeXLCalls.TryGetWorkbook(HostApp, CStr(vName))
            If vWkb IsNot Nothing AndAlso vWkb.Windows.Count > 0 Then
                Dim vSel As Excel.Range = TryCast(vWkb.Windows(1).Selection, Excel.Range)
                If vSel IsNot Nothing Then vAddr = vSel.Worksheet.Name & "!" & vSel.Address(False, False)
            End If
            vAddrs.Add(vAddr)
        Next
        Return vAddrs.ToArray()
    End Function

#End Region

#Region "Reading and copying sources"

    ''' <summary>
    ''' The texts of a range as rows of cells, leaving out rows (and columns) with no text at all
    ''' where asked.
    ''' </summary>
    Public Shared Function RangeTexts(vRange As Excel.Range, vSkipBlankRows As Boolean, vSkipBlankCols As Boolean) As String()()
        Dim vRows As Integer = vRange.Rows.Count
        Dim vCols As Integer = vRange.Columns.Count
        Dim vTexts(vRows - 1, vCols - 1) As String
        Dim vRowUsed(vRows - 1) As Boolean
        Dim vColUsed(vCols - 1) As Boolean
        For r = 1 To vRows
            For c = 1 To vCols
                vTexts(r - 1, c - 1) = CStr(vRange.Cells(r, c).Text)
                If vTexts(r - 1, c - 1) <> "" Then
                    vRowUsed(r - 1) = True
                    vColUsed(c - 1) = True
                End If
            Next
        Next
        Dim vTable As New List(Of String())
        For r = 0 To vRows - 1
            If vSkipBlankRows AndAlso Not vRowUsed(r) Then Continue For
            Dim vLine As New List(Of String)
            For c = 0 To vCols - 1
                If vSkipBlankCols AndAlso Not vColUsed(c) Then Continue For
                vLine.Add(vTexts(r, c))
            Next
            vTable.Add(vLine.ToArray())
        Next
        Return vTable.ToArray()
    End Function

    ''' <summary>
    ''' A table landmark for a range: the range's place and, in SourceData, its texts (a row of
    ''' cells each for a Word table, a tab-joined line each for a tabbed table).
    ''' </summary>
    Private Shared Function TableSrcLM(vRange As Excel.Range, vSkipBlankRows As Boolean, vSkipBlankCols As Boolean, vNameToUse As String, vTabbed As Boolean) As iSrcLM
        Dim vWkb As Excel.Workbook = vRange.Worksheet.Parent
        Dim vAddr As String = vRange.Worksheet.Name & "!" & vRange.Address(False, False)
        Dim vLM As iSrcLM = NewSrcLM(VBC.dmSrcFileTypeXLRanges, vWkb, vWkb.Name, vWkb.Path, "", "", "", If(vNameToUse = "", vAddr, vNameToUse), vAddr, VBC.dmLocateOK)
        vLM.SkipBlankRows = vSkipBlankRows
        vLM.SkipBlankCols = vSkipBlankCols
        Dim vTexts As String()() = RangeTexts(vRange, vSkipBlankRows, vSkipBlankCols)
        If vTabbed Then
            vLM.SourceData = vTexts.Select(Function(vLine) String.Join(vbTab, vLine)).ToArray()
        Else
            vLM.SourceData = vTexts
        End If
        Return vLM
    End Function

    ''' <summary>
    ''' The selected range as a Word table (or tabbed table) landmark; Nothing without a range.
    ''' </summary>
    Public Function BuildTableSrcLMVar(ByVal vSkipBlankRows As Integer, ByVal vSkipBlankCols As Integer, Optional vNameToUse As String = "", Optional vTabbed As Boolean = False) As Object
        Dim vRange As Excel.Range = TryCast(HostApp.Selection, Excel.Range)
        If vRange Is Nothing Then Return Nothing
        Return TableSrcLM(vRange, vSkipBlankRows <> 0, vSkipBlankCols <> 0, vNameToUse, vTabbed)
    End Function

    ''' <summary>
    ''' A named workbook's range as a table landmark, for a PowerPoint table.
    ''' </summary>
    Public Function CopyAndBuildPowerPointTableSrcLMVar(ByVal vWorkbookName As String, ByVal vRangeAddress As String, ByVal vPath As String) As Object
        Dim vResult As Integer
        Dim vRange As Excel.Range = SourceRange(SourceWkb(vWorkbookName, vPath, "", True, vResult), vRangeAddress)
        If vRange Is Nothing Then Return Nothing
        Return TableSrcLM(vRange, False, False, "", False)
    End Function

    ''' <summary>
    ''' A linked range as a table landmark (Word or tabbed), read from its source workbook.
    ''' </summary>
    Public Function OpenTableSrcLMVar(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByVal vSkipBlankRows As Boolean, ByVal vSkipBlankCols As Boolean, ByVal vNameToUse As String, ByVal vTabbed As Boolean) As Object
        Dim vResult As Integer
        Dim vRange As Excel.Range = SourceRange(SourceWkb(vWkbName, vPath, vFileID, True, vResult), vSheetLevelAddr)
        If vRange Is Nothing Then Return Nothing
        Return TableSrcLM(vRange, vSkipBlankRows, vSkipBlankCols, vNameToUse, vTabbed)
    End Function

    ''' <summary>
    ''' A linked range's texts, rows of cells.
    ''' </summary>
    Public Function OpenRangeTableVar(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByVal vSkipBlankRows As Boolean, ByVal vSkipBlankCols As Boolean) As Object
        Dim vResult As Integer
        Dim vRange As Excel.Range = SourceRange(SourceWkb(vWkbName, vPath, vFileID, True, vResult), vSheetLevelAddr)
        If vRange Is Nothing Then Return Nothing
        Return RangeTexts(vRange, vSkipBlankRows, vSkipBlankCols)
    End Function

    ''' <summary>
    ''' A linked range's values, rows of cells, as a chart's datasheet takes them.
    ''' </summary>
    Public Function CopyOpenRangeMSGraph(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String) As Object
        Dim vResult As Integer
        Dim vRange As Excel.Range = SourceRange(SourceWkb(vWkbName, vPath, vFileID, True, vResult), vSheetLevelAddr)
        If vRange Is Nothing Then Return Nothing
        Return vRange.Value
    End Function

    ''' <summary>
    ''' Copies a linked range as a picture to the clipboard: dmLocateOK, dmLocateLandmarkNA when it is
    ''' not found, dmLocateXLCopyFailed when Excel cannot copy it.
    ''' </summary>
    Public Function CopyOpenRangePicture2(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String) As Integer
        Dim vResult As Integer
        Dim vRange As Excel.Range = SourceRange(SourceWkb(vWkbName, vPath, vFileID, True, vResult), vSheetLevelAddr)
        If vRange Is Nothing Then Return If(vResult = VBC.dmLocateOK, VBC.dmLocateLandmarkNA, vResult)
        Try
            vRange.CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlPicture)
            Return VBC.dmLocateOK
        Catch ex As Exception
            Logger.LogError("CopyOpenRangePicture2 failed.", ex)
            Return VBC.dmLocateXLCopyFailed
        End Try
    End Function

    ''' <summary>
    ''' Copies a linked chart or group shape as a picture; rCopyResult says how it went and the shape
    ''' is returned (Nothing when not found).
    ''' </summary>
    Public Function CopyOpenShapePicture(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByRef rCopyResult As Integer) As Excel.Shape
        Dim vShape As Excel.Shape = SourceShape(SourceWkb(vWkbName, vPath, vFileID, True, rCopyResult), vSheetLevelAddr)
        If vShape Is Nothing Then
            If rCopyResult = VBC.dmLocateOK Then rCopyResult = VBC.dmLocateLandmarkNA
            Return Nothing
        End If
        Try
            CObj(vShape).CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlPicture)
            rCopyResult = VBC.dmLocateOK
        Catch ex As Exception
            Logger.LogError("CopyOpenShapePicture failed.", ex)
            rCopyResult = VBC.dmLocateXLCopyFailed
        End Try
        Return vShape
    End Function

    ''' <summary>
    ''' Saves a linked range's values, in place, as the first sheet of a new workbook vTempXLSFullName
    ''' (the embedded sheet's file).
    ''' </summary>
    Public Function CopyOpenRangeEmbXLS(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByVal vTempXLSFullName As String) As Integer
        Dim vResult As Integer
        Dim vRange As Excel.Range = SourceRange(SourceWkb(vWkbName, vPath, vFileID, True, vResult), vSheetLevelAddr)
        If vRange Is Nothing Then Return If(vResult = VBC.dmLocateOK, VBC.dmLocateLandmarkNA, vResult)
        Dim vTemp As Excel.Workbook = HostApp.Workbooks.Add()
        Try
            Dim vWks As Excel.Worksheet = vTemp.Worksheets(1)
            vWks.Range(vRange.Address).Value = vRange.Value
            vTemp.SaveAs(vTempXLSFullName)
        Finally
            vTemp.Close(False)
        End Try
        Return VBC.dmLocateOK
    End Function

    ''' <summary>
    ''' Writes a linked range's values from A1 of the first sheet of the open chart workbook
    ''' vToEmbChartWkbName (an embedded chart's data); rDataRangeAddr is where they went.
    ''' </summary>
    Public Function CopyOpenRangeToChartWkb(ByVal vFromWkbName As String, ByVal vFromSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByVal vToEmbChartWkbName As String, ByRef rDataRangeAddr As String) As Integer
        Dim vResult As Integer
        Dim vRange As Excel.Range = SourceRange(SourceWkb(vFromWkbName, vPath, vFileID, True, vResult), vFromSheetLevelAddr)
        If vRange Is Nothing Then Return If(vResult = VBC.dmLocateOK, VBC.dmLocateLandmarkNA, vResult)
        Dim vToWkb As Excel.Workbook = GaldaTro.SafeXLCalls.TryGetWorkbook(HostApp, vToEmbChartWkbName)
        If vToWkb Is Nothing Then Return VBC.dmLocateFileNA
        Dim vWks As Excel.Worksheet = vToWkb.Worksheets(1)
        Dim vTo As Excel.Range = vWks.Range("A1").Resize(vRange.Rows.Count, vRange.Columns.Count)
        vTo.Value = vRange.Value
        rDataRangeAddr = vWks.Name & "!" & vTo.Address(False, False)
        Return VBC.dmLocateOK
    End Function

#End Region

End Class
