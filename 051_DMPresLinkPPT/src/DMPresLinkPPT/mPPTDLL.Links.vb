Imports DMVBLibB
Imports EvtaTra.Utilities
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports VBC = DMVBLibB.mConst

Namespace DMPresLinkPPT
''' <summary>
''' The linking engine of the slides: an Excel range, chart or group (a landmark, iSrcLM) is
''' located and read through Excel's DM handler (mDOM.CallXL) and placed on a slide as a table,
''' text, a picture or an embedded object, whose "DMSoftTag" tag holds the landmark; updating
''' reads the source again.
''' </summary>
Partial Module mPPTDLL

    ''' <summary>
    ''' Locates rSrcLM's source in Excel (its range by landmark or address, its chart or group by
    ''' "Sheet!Shape"), read only where vReadOnly; rSrcLM takes the located address and result,
    ''' which is returned. A workbook the locate opens is added to rSrcFiles (OpenedFile), so that
    ''' CloseSources closes it. The further options the callers pass are not used here.
    ''' </summary>
    Public Function LocateSource(ByVal vSilent As Boolean, ByVal rSrcFiles As iSrcFiles, ByVal rSrcLM As iSrcLM, ByVal vReadOnly As Boolean, ByVal ParamArray vOptions() As Object) As Integer
        Dim handler As Object = mDOM.CallXL()
        If handler Is Nothing Then
            rSrcLM.LocateResult = VBC.dmLocateXLClosed
            Return rSrcLM.LocateResult
        End If
        Dim wasOpen As Boolean = WorkbookIsOpen(rSrcLM.FileName)
        Dim found As iSrcLM
        Select Case rSrcLM.FileType
            Case VBC.dmSrcFileTypeXLCharts
                found = handler.LocateSourceChartA(rSrcLM.FileName, rSrcLM.Path, rSrcLM.FileUID, rSrcLM.DMSheetSlide, rSrcLM.NameConcat, rSrcLM.Friendly, rSrcLM.AddrActual, vReadOnly, False, False)
            Case VBC.dmSrcFileTypeXLGroups
                found = handler.LocateSourceGroupA(rSrcLM.FileName, rSrcLM.Path, rSrcLM.FileUID, rSrcLM.DMSheetSlide, rSrcLM.NameConcat, rSrcLM.Friendly, rSrcLM.AddrActual, vReadOnly, False, False)
            Case Else
                found = handler.LocateSourceRangeA(rSrcLM.FileName, rSrcLM.Path, rSrcLM.FileUID, rSrcLM.DMSheetSlide, rSrcLM.NameConcat, rSrcLM.Friendly, rSrcLM.AddrActual, rSrcLM.AddrAdjusted, vReadOnly, 0, False)
        End Select
        rSrcLM.LocateResult = found.LocateResult
        If found.LocateResult = VBC.dmLocateOK Then
            rSrcLM.FileName = found.FileName
            rSrcLM.Path = found.Path
            rSrcLM.AddrActual = found.AddrActual
            rSrcLM.AddrAdjusted = found.AddrAdjusted
            If rSrcFiles IsNot Nothing AndAlso Not wasOpen AndAlso Not rSrcFiles.Cast(Of iSrcFile).Any(Function(f) String.Equals(f.FileName, found.FileName, StringComparison.OrdinalIgnoreCase)) Then
                rSrcFiles.Add(New iSrcFile With {.AppType = VBC.dmSrcAppTypeXL, .FileName = found.FileName, .PathActive = found.Path, .FileUID = rSrcLM.FileUID, .OpenedFile = True})
            End If
        ElseIf Not vSilent Then
            Logger.LogInfo("Locating " & rSrcLM.FileName & " " & rSrcLM.AddrActual & " gave " & found.LocateResult)
        End If
        Return rSrcLM.LocateResult
    End Function

    ''' <summary>
    ''' Whether the Excel that runs has the workbook vFileName open.
    ''' </summary>
    Private Function WorkbookIsOpen(ByVal vFileName As String) As Boolean
        Dim lError As Boolean
        Dim xl As Object = mXLA.GetOpenXL(lError)
        If xl Is Nothing OrElse String.IsNullOrEmpty(vFileName) Then Return False
        For Each wkb As Object In xl.Workbooks
            If String.Equals(CStr(wkb.Name), vFileName, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Closes the workbooks that locating opened (OpenedFile); those the user had open stay.
    ''' </summary>
    Public Sub CloseSources(ByVal vSrcFiles As iSrcFiles)
        If vSrcFiles Is Nothing Then Exit Sub
        Dim handler As Object = mDOM.CallXL()
        If handler Is Nothing Then Exit Sub
        For Each srcFile As iSrcFile In vSrcFiles
            Try
                If srcFile.OpenedFile Then handler.CloseOpenWkb(srcFile.FileName)
            Catch ex As Exception
                Logger.LogError("Closing " & srcFile.FileName & " failed.", ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Whether the presentation (the active one when vPres is Nothing) may be changed: it is not
    ''' open read only. Unless vSilent, the user is told when it is.
    ''' </summary>
    Public Function DMSCanAccessPres(ByVal vPres As Presentation, ByVal vSilent As Boolean) As Boolean
        Dim pres As Presentation = If(vPres, HostApp.ActivePresentation)
        If pres.ReadOnly <> MsoTriState.msoTrue Then Return True
        If Not vSilent Then DMVBLibB.iScreen.DMMsgBox("", mPL.LocateResultMsg(VBC.dmLocateNoDMSWriteAccess) & ".", , dmPlainCaption)
        Return False
    End Function

    ''' <summary>
    ''' Updates each linked item of vLinkItems from its source (with a progress meter unless
    ''' vSilent); rResults gets each item's locate result, in their order. Unless vSilent, the
    ''' user is told how many failed. True when all were updated.
    ''' </summary>
    Public Function UpdateLinkItems(ByVal vLinkItems As iCollection, ByVal vAdjustRanges As Object, ByVal vFromXL As Boolean, ByVal vIsUserUnloading As Boolean, ByVal vSilent As Boolean, ByRef rResults As Object, ByVal vIsFromLinkedItemsWizard As Boolean) As Boolean
        Dim oks As Integer, showErrs As Boolean, cancelled As Boolean
        If vLinkItems Is Nothing OrElse vLinkItems.Count = 0 Then
            rResults = New Object() {}
            Return False
        End If
        If vSilent Then
            UpdateLinkedShapeItems(vLinkItems, vAdjustRanges, New SilentModeProgressMeter, vFromXL, oks, showErrs, cancelled, vSilent)
        Else
            UpdateLinkedShapeItemsWithProgressMeter(vLinkItems, vAdjustRanges, vFromXL, oks, showErrs, cancelled, New BelreVo.Utilities.OfficeProgressMeter.ProgressMeter(), vSilent)
        End If
        Dim results(vLinkItems.Count - 1) As Object
        For i As Integer = 1 To vLinkItems.Count
            results(i - 1) = CType(vLinkItems.Item(i), cLinkItem).SrcLM.LocateResult
        Next
        rResults = results
        If showErrs AndAlso Not vSilent Then
            DMVBLibB.iScreen.DMMsgBox("", (vLinkItems.Count - oks) & " of " & vLinkItems.Count & " linked items could not be updated.", , dmPlainCaption)
        End If
        Return oks = vLinkItems.Count
    End Function

    ''' <summary>
    ''' Locates the sources of vLinkItems, updates each item whose source is found (vAdjustRanges:
    ''' per item, or for all, whether the item takes its source's new size; DBNull keeps each
    ''' item's own setting), and closes the workbooks it opened. rOKs counts the updated items;
    ''' rShowErrs says some failed; rCancelled that the user cancelled on the meter.
    ''' </summary>
    Public Sub UpdateLinkedShapeItems(ByVal vLinkItems As iCollection, ByVal vAdjustRanges As Object, ByVal vProgressMeter As BelreVo.Utilities.OfficeProgressMeter.ICancelableProgressMeter, ByVal vFromXL As Boolean, ByRef rOKs As Integer, ByRef rShowErrs As Boolean, ByRef rCancelled As Boolean, Optional ByVal vSilent As Boolean = False)
        Dim srcFiles As New iSrcFiles
        Try
            For i As Integer = 1 To vLinkItems.Count
                If vProgressMeter IsNot Nothing AndAlso vProgressMeter.IsCanceled() Then
                    rCancelled = True
                    Exit For
                End If
                Dim linkItem As cLinkItem = vLinkItems.Item(i)
                If vProgressMeter IsNot Nothing Then vProgressMeter.UpdateProgress(CByte(100 * (i - 1) \ vLinkItems.Count))
                Dim adjustRange As Boolean
                If vAdjustRanges Is Nothing OrElse TypeOf vAdjustRanges Is DBNull Then
                    adjustRange = linkItem.AdjustRange()
                ElseIf TypeOf vAdjustRanges Is Array Then
                    adjustRange = CBool(CType(vAdjustRanges, Array).GetValue(i - 1))
                Else
                    adjustRange = CBool(vAdjustRanges)
                End If
                If LocateSource(vSilent, srcFiles, linkItem.SrcLM, True) = VBC.dmLocateOK Then
                    linkItem.Update(2, linkItem.ShapeType(), adjustRange, True, False, mPL.PreserveNumberFormatting(), rCancelled, "", Nothing, Nothing, Nothing, "", True, vSilent)
                End If
                LogLocateResultUpdate(linkItem.SrcLM.LocateResult)
                If linkItem.SrcLM.LocateResult = VBC.dmLocateOK Then rOKs += 1 Else rShowErrs = True
            Next
        Finally
            CloseSources(srcFiles)
        End Try
    End Sub

    ''' <summary>
    ''' Places the source of vSrcLM (located already) on vSlide at vLeft, vTop as vDestType: a
    ''' table of its values, the text of its cell, its picture, or an embedded sheet of its values.
    ''' The new shape carries the landmark in its tag. Nothing, with rResult saying why, when the
    ''' source can't be read or placed.
    ''' </summary>
    Friend Function PlaceLinkedShape(ByVal vSlide As Slide, ByVal vSrcLM As iSrcLM, ByVal vDestType As Integer, ByVal vLeft As Single, ByVal vTop As Single, ByRef rResult As Integer) As Shape
        Dim handler As Object = mDOM.CallXL()
        If handler Is Nothing Then
            rResult = VBC.dmLocateXLClosed
            Return Nothing
        End If
        Dim shape As Shape = Nothing
        Try
            Select Case vDestType
                Case VBC.dmDestPowerPointTable
                    Dim values As Object = handler.CopyOpenRangeMSGraph(vSrcLM.FileName, vSrcLM.AddrActual, vSrcLM.Path, vSrcLM.FileUID)
                    If values Is Nothing Then
                        rResult = VBC.dmLocateLandmarkNA
                        Return Nothing
                    End If
                    Dim cells(,) As Object = ValuesAsTable(values)
                    shape = vSlide.Shapes.AddTable(cells.GetLength(0), cells.GetLength(1), vLeft, vTop)
                    FillTable(shape.Table, cells)
                Case VBC.dmDestText
                    Dim text As String = SourceText(handler, vSrcLM)
                    If text Is Nothing Then
                        rResult = VBC.dmLocateLandmarkNA
                        Return Nothing
                    End If
                    shape = vSlide.Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, vLeft, vTop, 200, 20)
                    shape.TextFrame.TextRange.Text = text
                Case VBC.dmDestDMShape
                    rResult = CopySourcePicture(handler, vSrcLM)
                    If rResult <> VBC.dmLocateOK Then Return Nothing
                    shape = PastePicture(vSlide, vLeft, vTop)
                Case Else
                    Dim tempFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx")
                    Try
                        rResult = handler.CopyOpenRangeEmbXLS(vSrcLM.FileName, vSrcLM.AddrActual, vSrcLM.Path, vSrcLM.FileUID, 0, False, tempFile)
                        If rResult <> VBC.dmLocateOK Then Return Nothing
                        ' Late bound: the object is embedded from the saved sheet, which is then no longer needed.
                        shape = CObj(vSlide.Shapes).AddOLEObject(vLeft, vTop, -1, -1, "", tempFile)
                    Finally
                        If IO.File.Exists(tempFile) Then IO.File.Delete(tempFile)
                    End Try
            End Select
        Catch ex As Exception
            Logger.LogError("Placing the linked item failed.", ex)
            rResult = If(vDestType = VBC.dmDestDMShape, VBC.dmLocateClipboardIssue, VBC.dmLocateCopyProblem)
            Return Nothing
        End Try
        vSrcLM.DestType = CStr(vDestType)
        vSrcLM.LastUpdate = Now.ToString()
        vSrcLM.LocateResult = VBC.dmLocateOK
        shape.Tags.Add(mConst.dmTagPPTSource, vSrcLM.GetXML())
        rResult = VBC.dmLocateOK
        Return shape
    End Function

    ''' <summary>
    ''' The text of vSrcLM's source: a cell's text as Excel shows it; a range's values as a tabbed
    ''' table (a line per row, a tab between cells). Nothing when the source can't be read.
    ''' </summary>
    Friend Function SourceText(ByVal vHandler As Object, ByVal vSrcLM As iSrcLM) As String
        Dim text As Object = vHandler.GetCellText(vSrcLM.FileName, vSrcLM.AddrActual, vSrcLM.Path, vSrcLM.FileUID)
        If text Is Nothing Then Return Nothing
        Dim values As Object = vHandler.CopyOpenRangeMSGraph(vSrcLM.FileName, vSrcLM.AddrActual, vSrcLM.Path, vSrcLM.FileUID)
        If Not TypeOf values Is Array Then Return CStr(text)
        Dim cells(,) As Object = ValuesAsTable(values)
        Dim lines As New List(Of String)
        For r As Integer = 0 To cells.GetLength(0) - 1
            lines.Add(String.Join(vbTab, Enumerable.Range(0, cells.GetLength(1)).Select(Function(c) If(cells(r, c) Is Nothing, "", CStr(cells(r, c))))))
        Next
        Return String.Join(vbCr, lines)
    End Function

    ''' <summary>
    ''' Copies the source of vSrcLM as a picture in Excel (a range, or a chart or group shape);
    ''' the locate result of the copy.
    ''' </summary>
    Friend Function CopySourcePicture(ByVal vHandler As Object, ByVal vSrcLM As iSrcLM) As Integer
        Dim copyResult As Integer
        Select Case vSrcLM.FileType
            Case VBC.dmSrcFileTypeXLCharts
                vHandler.CopyOpenChartPicture(vSrcLM.FileName, vSrcLM.AddrActual, vSrcLM.Path, vSrcLM.FileUID, copyResult, False, True)
            Case VBC.dmSrcFileTypeXLGroups
                vHandler.CopyOpenGroupPicture(vSrcLM.FileName, vSrcLM.AddrActual, vSrcLM.Path, vSrcLM.FileUID, copyResult, False)
            Case Else
                copyResult = vHandler.CopyOpenRangePicture2(vSrcLM.FileName, vSrcLM.AddrActual, vSrcLM.Path, vSrcLM.FileUID, 0, False, True)
        End Select
        Return copyResult
    End Function

    ''' <summary>
    ''' Pastes the copied picture on vSlide at vLeft, vTop.
    ''' </summary>
    Friend Function PastePicture(ByVal vSlide As Slide, ByVal vLeft As Single, ByVal vTop As Single) As Shape
        Dim shape As Shape = vSlide.Shapes.Paste()(1)
        shape.Left = vLeft
        shape.Top = vTop
        Return shape
    End Function

    ''' <summary>
    ''' A range's values as rows and columns from 0: a single value is one cell.
    ''' </summary>
    Friend Function ValuesAsTable(ByVal vValues As Object) As Object(,)
        Dim values As Array = TryCast(vValues, Array)
        If values Is Nothing Then Return New Object(0, 0) {{vValues}}
        Dim cells(values.GetLength(0) - 1, values.GetLength(1) - 1) As Object
        For r As Integer = 0 To values.GetLength(0) - 1
            For c As Integer = 0 To values.GetLength(1) - 1
                cells(r, c) = values.GetValue(values.GetLowerBound(0) + r, values.GetLowerBound(1) + c)
            Next
        Next
        Return cells
    End Function

    ''' <summary>
    ''' Writes the values into the table's cells, row by row; the table grows or shrinks to their
    ''' size.
    ''' </summary>
    Friend Sub FillTable(ByVal vTable As Table, ByVal vCells As Object(,))
        Do While vTable.Rows.Count < vCells.GetLength(0) : vTable.Rows.Add() : Loop
        Do While vTable.Rows.Count > vCells.GetLength(0) : vTable.Rows(vTable.Rows.Count).Delete() : Loop
        Do While vTable.Columns.Count < vCells.GetLength(1) : vTable.Columns.Add() : Loop
        Do While vTable.Columns.Count > vCells.GetLength(1) : vTable.Columns(vTable.Columns.Count).Delete() : Loop
        For r As Integer = 0 To vCells.GetLength(0) - 1
            For c As Integer = 0 To vCells.GetLength(1) - 1
                vTable.Cell(r + 1, c + 1).Shape.TextFrame.TextRange.Text = If(vCells(r, c) Is Nothing, "", CStr(vCells(r, c)))
            Next
        Next
    End Sub

End Module
End Namespace
