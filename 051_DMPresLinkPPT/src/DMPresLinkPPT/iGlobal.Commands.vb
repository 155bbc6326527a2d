Imports DMVBLibB
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Logger = EvtaTra.Utilities.Logger
Imports VBC = DMVBLibB.mConst

Namespace DMPresLinkPPT
Partial Public Class iGlobal

#Region "Linking from Excel"

    ''' <summary>
    ''' Links what is selected in Excel (a range, chart or group; named vNameToUse where given) into
    ''' the active slide as vForceShapeType (a picture when 0); with vOKToReplaceSel, it takes the
    ''' place of the selected shape. The locate result is returned and, unless vSkipPrompt, told
    ''' to the user when it failed.
    ''' </summary>
    Public Overridable Function QuickGrab(ByVal vFromXL As Boolean, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False, Optional ByVal vSkipPrompt As Boolean = False, Optional ByVal vForceShapeType As Integer = 0) As Integer
        Dim result As Integer
        Try
            result = mPPTDLL.Begin(True)
            If result <= 0 Then result = GrabSelection(vNameToUse, vOKToReplaceSel, If(vForceShapeType > 0, vForceShapeType, VBC.dmDestDMShape))
        Catch ex As Exception
            Logger.LogError("QuickGrab failed.", ex)
            result = VBC.dmLocateUnknownError
        End Try
        If result <> VBC.dmLocateOK AndAlso Not vSkipPrompt Then mPL.MsgTestResult(result, VBC.dmSrcAppTypeXL)
        Return result
    End Function

    Private Function GrabSelection(ByVal vNameToUse As String, ByVal vOKToReplaceSel As Boolean, ByVal vDestType As Integer) As Integer
        Dim handler As Object = mDOM.CallXL()
        If handler Is Nothing Then Return VBC.dmLocateXLClosed
        Dim srcLM As iSrcLM = handler.QuickGrabSrcLMVar(vNameToUse, Nothing)
        If srcLM Is Nothing Then Return VBC.dmLocateNoRangeSel
        Dim slide As Slide = DMPPTLib.iPres.ActiveSlide(HostApp.ActivePresentation)
        Dim replaced As Shape = If(vOKToReplaceSel, DMPPTLib.iPPTShape.GetFirstSelectedShape(), Nothing)
        Dim result As Integer
        Dim shape As Shape = mPPTDLL.PlaceLinkedShape(slide, srcLM, vDestType, If(replaced Is Nothing, 0, replaced.Left), If(replaced Is Nothing, 0, replaced.Top), result)
        If shape Is Nothing Then Return result
        If replaced IsNot Nothing Then replaced.Delete()
        shape.Select()
        Return VBC.dmLocateOK
    End Function

    ''' <summary>
    ''' QuickGrab called from Excel: vArgs holds the selection's direction, the graph alert, the
    ''' time-out skip, the destination type and whether to skip the prompt, in that order.
    ''' </summary>
    Public Overridable Function QuickGrabFromXL(Optional ByVal vArgs As Object = Nothing) As Integer
        If vArgs Is Nothing Then Return QuickGrab(True)
        Return QuickGrab(True, "", False, CBool(vArgs(4)), CInt(vArgs(3)))
    End Function

    Public Overridable Function ImportCellFromXLAsTextFromPPA(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
        Return QuickGrab(vFromXL, vNameToUse, vOKToReplaceSel, False, VBC.dmDestText)
    End Function

    Public Overridable Function ImportFromXLAsPictureFromPPA(Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
        Return QuickGrab(True, vNameToUse, vOKToReplaceSel, False, VBC.dmDestDMShape)
    End Function

    Public Overridable Function ImportXLRangeAsMSGraph(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
        Return QuickGrab(vFromXL, vNameToUse, vOKToReplaceSel, False, VBC.dmDestMSGraph)
    End Function

    Public Overridable Function ImportXLRangeAsXLC(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
        Return QuickGrab(vFromXL, vNameToUse, vOKToReplaceSel, False, VBC.dmDestEmbXLC)
    End Function

    Public Overridable Function ImportXLRangeAsPPTTable(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
        Return QuickGrab(vFromXL, vNameToUse, vOKToReplaceSel, False, VBC.dmDestPowerPointTable)
    End Function

    Public Overridable Function ImportXLRangeAsXLS(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
        Return QuickGrab(vFromXL, vNameToUse, vOKToReplaceSel, False, VBC.dmDestEmbXLS)
    End Function

    Public Overridable Function BuildEmbWordTableFromXL(Optional ByVal vVar As Object = Nothing) As Integer
        Return QuickGrab(True, "", False, False, VBC.dmDestEmbWord)
    End Function

    ''' <summary>
    ''' The Excel selection's values as a tabbed table: linked text, a line per row and a tab between
    ''' cells.
    ''' </summary>
    Public Overridable Function BuildEmbTabbedTableFromXL(Optional ByVal vVar As Object = Nothing) As Integer
        Return QuickGrab(True, "", False, False, VBC.dmDestText)
    End Function

    ''' <summary>
    ''' Each print area of the active workbook becomes a linked item on a slide of its own after the
    ''' active one (an embedded sheet with vEmbedded, else a picture).
    ''' </summary>
    Public Overridable Function ImportBookAreaFromPPA(Optional ByVal vFromXL As Boolean = False, Optional ByVal vEmbedded As Boolean = False) As Integer
        Return ImportPrintAreas(True, vEmbedded)
    End Function

    ''' <summary>
    ''' As ImportBookAreaFromPPA, for the print area of the active sheet.
    ''' </summary>
    Public Overridable Function ImportSheetAreaFromPPA(Optional ByVal vFromXL As Boolean = False, Optional ByVal vEmbedded As Boolean = False) As Integer
        Return ImportPrintAreas(False, vEmbedded)
    End Function

    Private Function ImportPrintAreas(ByVal vWholeBook As Boolean, ByVal vEmbedded As Boolean) As Integer
        Dim result As Integer = mPPTDLL.Begin(True)
        If result > 0 Then Return result
        Try
            Dim handler As Object = mDOM.CallXL()
            If handler Is Nothing Then Return VBC.dmLocateXLClosed
            Dim srcLMs As iSrcLMs = If(vWholeBook, handler.BookPrintAreaSrcLMsVar(), handler.SheetPrintAreaSrcLMsVar())
            Dim slide As Slide = DMPPTLib.iPres.ActiveSlide(HostApp.ActivePresentation)
            result = VBC.dmLocateNoRangeSel
            For Each srcLM As iSrcLM In srcLMs
                slide = HostApp.ActivePresentation.Slides.AddSlide(slide.SlideIndex + 1, slide.CustomLayout)
                mPPTDLL.PlaceLinkedShape(slide, srcLM, If(vEmbedded, VBC.dmDestEmbXLS, VBC.dmDestDMShape), 0, 0, result)
                If result <> VBC.dmLocateOK Then Exit For
            Next
            Return result
        Catch ex As Exception
            Logger.LogError("Importing the print areas failed.", ex)
            Return VBC.dmLocateUnknownError
        End Try
    End Function

    ''' <summary>
    ''' An unfilled box of the size of Excel's selection, on the active slide: where a table is to
    ''' come.
    ''' </summary>
    Public Overridable Function MakeTableOutline() As Integer
        Using status As New ExcelStatus
            If Not status.CanLinkToExcel Then Return status.LocateResult
            Try
                Dim selection As Object = status.ExcelAppReference.Selection
                Dim slide As Slide = DMPPTLib.iPres.ActiveSlide(HostApp.ActivePresentation)
                Dim box As Shape = slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 0, 0, CSng(selection.Width), CSng(selection.Height))
                box.Fill.Visible = MsoTriState.msoFalse
                Return VBC.dmLocateOK
            Catch ex As Exception
                Logger.LogError("MakeTableOutline failed.", ex)
                Return VBC.dmLocateNoRangeSel
            End Try
        End Using
    End Function

#End Region

#Region "Updating linked items"

    ''' <summary>
    ''' The linked items of the selection: each selected shape's link, and the text links of its
    ''' text (only those whose text is selected unless vAllTextLinks). With no linked item
    ''' selected and vWholeSlideIfNone, all linked items of the active slide. The further options
    ''' the callers pass are not used here.
    ''' </summary>
    Public Function InitSelLinkItems(ByVal vWholeSlideIfNone As Boolean, ByVal vAllTextLinks As Boolean, ByVal ParamArray vOptions() As Object) As iCollection
        Dim items As New iCollection
        Dim shapes As New List(Of Shape)
        Try
            If HostApp.ActiveWindow.Selection.Type = PpSelectionType.ppSelectionShapes OrElse HostApp.ActiveWindow.Selection.Type = PpSelectionType.ppSelectionText Then
                For Each shape As Shape In HostApp.ActiveWindow.Selection.ShapeRange
                    shapes.Add(shape)
                Next
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        AppendLinkItems(shapes, items, Not vAllTextLinks)
        If items.Count = 0 AndAlso vWholeSlideIfNone Then
            Dim slide As Slide = DMPPTLib.iPres.ActiveSlide(HostApp.ActivePresentation)
            If slide IsNot Nothing Then AppendLinkItems(slide.Shapes.Cast(Of Shape), items, False)
        End If
        Return items
    End Function

    Private Sub AppendLinkItems(ByVal vShapes As IEnumerable(Of Shape), ByVal rItems As iCollection, ByVal vSelectedTextOnly As Boolean)
        For Each shape As Shape In vShapes
            If mPPTDLL.AppendTextLinkItemsOfShape(shape, rItems, vSelectedTextOnly) Then Continue For
            If String.IsNullOrEmpty(shape.Tags(mConst.dmTagPPTSource)) Then Continue For
            Dim linkItem As New cLinkItem
            linkItem.InitShapeLink(shape)
            linkItem.Load()
            rItems.Add(linkItem)
        Next
    End Sub

    ''' <summary>
    ''' The first selected shape as a link item (loaded; a shape without a link has the locate
    ''' result dmLocateNoLinks), or Nothing when no shape is selected. The options the callers
    ''' pass are not used here.
    ''' </summary>
    Public Function InitSelLinkItem(ByVal ParamArray vOptions() As Object) As cLinkItem
        Dim shape As Shape = DMPPTLib.iPPTShape.GetFirstSelectedShape()
        If shape Is Nothing Then Return Nothing
        Dim linkItem As New cLinkItem
        linkItem.InitShapeLink(shape, True)
        linkItem.Load(True)
        Return linkItem
    End Function

    ''' <summary>
    ''' Updates the selected linked items from their sources.
    ''' </summary>
    Public Sub UpdateShape() Implements DMInterfaces.Pitchbook.IDMPreslinkPptPitchbookiGlobal.UpdateShape
        Try
            If mPPTDLL.Begin(True) > 0 Then Exit Sub
            Dim results As Object = Nothing
            mPPTDLL.UpdateLinkItems(InitSelLinkItems(False, False), DBNull.Value, False, False, False, results, False)
        Catch ex As Exception
            Logger.LogError("UpdateShape failed.", ex)
        End Try
    End Sub

#End Region

#Region "Presentations as sources"

    ''' <summary>
    ''' The source presentation vFileName in vPath, found open or opened as openDocumentOptions
    ''' say: an iSrcFile whose LocateResultFileLevel says whether it was found.
    ''' </summary>
    Public Overridable Function LocateSourceFile(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, ByVal openDocumentOptions As DMDMSLib.OpenDocumentOptions, Optional ByVal vMRUNames As Object = Nothing) As Object
        Dim opened As Boolean, conflict As Boolean, errorMessage As String = ""
        Dim pres As Presentation = mDOM.oDMPPTLib.iPres.GetPres2(vFileName, vPath, openDocumentOptions, opened, conflict, errorMessage)
        Dim srcFile As New iSrcFile
        srcFile.AppType = VBC.dmSrcAppTypePPTOpen
        srcFile.FileName = If(pres Is Nothing, vFileName, pres.Name)
        srcFile.PathActive = If(pres Is Nothing, vPath, pres.Path)
        srcFile.FileUID = If(vFileID Is Nothing, "", CStr(vFileID))
        srcFile.OpenedFile = opened
        srcFile.LocateResultFileLevel = If(pres Is Nothing, VBC.dmLocateFileNA, If(conflict, VBC.dmLocateFoundWrongPath, VBC.dmLocateOK))
        If pres Is Nothing Then Logger.LogInfo(errorMessage)
        Return srcFile
    End Function

    ''' <summary>
    ''' Locates a linked shape of a source presentation: the shape named vLandmark (else
    ''' vSheetLevelAddr), on the slide whose ID is vDMWksName where given. With vActivate, its
    ''' slide is shown and it is selected. An iSrcLM whose LocateResult says how it went.
    ''' </summary>
    Public Overridable Function LocateSourceShape(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, ByVal vDMWksName As String, ByVal vLandmark As String, ByVal vLMFriendly As String, ByVal vSheetLevelAddr As String, ByVal vReadOnly As Boolean, ByVal vActivate As Boolean) As Object
        Dim srcLM As New iSrcLM With {.FileType = VBC.dmSrcFileTypePPTOpen, .FileName = vFileName, .Path = vPath, .FileUID = If(vFileID Is Nothing, "", CStr(vFileID)),
                                      .DMSheetSlide = vDMWksName, .NameConcat = vLandmark, .Friendly = vLMFriendly, .AddrActual = vSheetLevelAddr, .AddrAdjusted = vSheetLevelAddr}
        Dim srcFile As iSrcFile = LocateSourceFile(vFileName, vPath, vFileID, New DMDMSLib.OpenDocumentOptions With {.IsReadOnly = vReadOnly})
        srcLM.LocateResult = srcFile.LocateResultFileLevel
        If srcLM.LocateResult <> VBC.dmLocateOK Then Return srcLM
        Dim slide As Slide = Nothing
        Dim shape As Shape = FindSourceShape(DMPPTLib.iPres.OpenedPresByFullName(srcFile.FullName), vDMWksName, If(String.IsNullOrEmpty(vLandmark), vSheetLevelAddr, vLandmark), slide)
        If shape Is Nothing Then
            srcLM.LocateResult = VBC.dmLocateLandmarkNA
            Return srcLM
        End If
        If vActivate Then ShowShape(slide, shape)
        Return srcLM
    End Function

    Private Function FindSourceShape(ByVal vPres As Presentation, ByVal vSlideID As String, ByVal vShapeName As String, ByRef rSlide As Slide) As Shape
        If vPres Is Nothing Then Return Nothing
        If IsNumeric(vSlideID) Then
            rSlide = vPres.Slides.FindBySlideID(CInt(vSlideID))
            Return If(rSlide Is Nothing, Nothing, DMPPTLib.iPres.FindShapeInSlide(vShapeName, rSlide))
        End If
        Return DMPPTLib.iPres.FindShapeInPresentation(vShapeName, vPres, rSlide)
    End Function

    Private Sub ShowShape(ByVal vSlide As Slide, ByVal vShape As Shape)
        Dim pres As Presentation = vSlide.Parent
        If pres.Windows.Count > 0 Then
            pres.Windows(1).Activate()
            pres.Windows(1).View.GotoSlide(vSlide.SlideIndex)
        End If
        vShape.Select()
    End Sub

    ''' <summary>
    ''' Shows the shape vShapeName of the open presentation vFileName (on the slide with ID
    ''' vDMSheetSlide where given); False when it is not found.
    ''' </summary>
    Public Overridable Function ActivateOpenShape(ByVal vFileName As String, ByVal vShapeName As String, ByVal vDMSheetSlide As String) As Boolean
        Try
            Dim slide As Slide = Nothing
            Dim shape As Shape = FindSourceShape(DMPPTLib.iPres.OpenedPresByFullName(vFileName), vDMSheetSlide, vShapeName, slide)
            If shape Is Nothing Then Return False
            ShowShape(slide, shape)
            Return True
        Catch ex As Exception
            Logger.LogError("ActivateOpenShape failed.", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies a shape of an open source presentation to the clipboard; vArgs holds the
    ''' presentation's name, the shape's name and its slide's ID. True when copied.
    ''' </summary>
    Public Overridable Function CopyOpenShapePicture(ByVal vArgs As Object) As Boolean
        Try
            Dim slide As Slide = Nothing
            Dim shape As Shape = FindSourceShape(DMPPTLib.iPres.OpenedPresByFullName(CStr(vArgs(0))), CStr(vArgs(2)), CStr(vArgs(1)), slide)
            If shape Is Nothing Then Return False
            slide.Shapes.Range(shape.Name).Copy()
            Return True
        Catch ex As Exception
            Logger.LogError("CopyOpenShapePicture failed.", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Locates each landmark of vSrcLMsVar that belongs to the source presentation vSrcFileVar
    ''' and adds it to the file's SrcLMs; returns the file.
    ''' </summary>
    Public Overridable Function LoadLMsToSrcFileVar(ByVal vSrcFileVar As Object, ByVal vSrcLMsVar As Object) As Object
        Dim srcFile As iSrcFile = vSrcFileVar
        If vSrcLMsVar IsNot Nothing Then
            For Each srcLM As iSrcLM In vSrcLMsVar
                If Not String.Equals(srcLM.FileName, srcFile.FileName, StringComparison.OrdinalIgnoreCase) Then Continue For
                srcFile.SrcLMs.Add(LocateSourceShape(srcFile.FileName, srcFile.PathActive, srcFile.FileUID, srcLM.DMSheetSlide, srcLM.NameConcat, srcLM.Friendly, srcLM.AddrActual, True, False))
            Next
        End If
        srcFile.LoadedLMs = True
        Return srcFile
    End Function

    ''' <summary>
    ''' The standard file vStdFileVar is added to the source files vSrcFilesVar unless one of its
    ''' name is there already; returns the files.
    ''' </summary>
    Public Overridable Function EnsureStdFileLoaded(ByVal vStdFileVar As Object, ByVal vSrcFilesVar As Object) As Object
        Dim srcFiles As iSrcFiles = If(vSrcFilesVar, New iSrcFiles)
        Dim stdFile As iSrcFile = vStdFileVar
        If stdFile IsNot Nothing AndAlso Not srcFiles.Cast(Of iSrcFile).Any(Function(f) String.Equals(f.FileName, stdFile.FileName, StringComparison.OrdinalIgnoreCase)) Then srcFiles.Add(stdFile)
        Return srcFiles
    End Function

    ''' <summary>
    ''' The landmark of the selected shape, as a source for a link: the active presentation, the
    ''' slide's ID and the shape's name; Nothing when no shape is selected.
    ''' </summary>
    Public Overridable Function QuickGrabSrcLMVar() As Object
        Dim shape As Shape = DMPPTLib.iPPTShape.GetFirstSelectedShape()
        If shape Is Nothing Then Return Nothing
        Dim pres As Presentation = HostApp.ActivePresentation
        Dim slide As Slide = TryCast(shape.Parent, Slide)
        Return New iSrcLM With {.FileType = VBC.dmSrcFileTypePPTOpen, .FileName = pres.Name, .Path = pres.Path, .DMSheetSlide = If(slide Is Nothing, "", CStr(slide.SlideID)),
                                .NameConcat = shape.Name, .Friendly = shape.Name, .AddrActual = shape.Name, .AddrAdjusted = shape.Name, .LocateResult = VBC.dmLocateOK}
    End Function

    ''' <summary>
    ''' The number of linked items in the active presentation.
    ''' </summary>
    Public Overridable Function TotalNames() As Integer
        If HostApp.Presentations.Count = 0 Then Return 0
        Dim count As Integer
        For Each slide As Slide In HostApp.ActivePresentation.Slides
            For Each shape As Shape In slide.Shapes
                If Not String.IsNullOrEmpty(shape.Tags(mConst.dmTagPPTSource)) Then count += 1
            Next
        Next
        Return count
    End Function

#End Region

    ''' <summary>
    ''' Closes the source presentation vFileName when it is open without a window, as the add-in
    ''' opens a source; one the user has open stays.
    ''' </summary>
    Public Overridable Sub CloseSource(ByVal vFileName As String)
        Try
            Dim pres = DMPPTLib.iPres.OpenedPresByFullName(vFileName)
            If pres IsNot Nothing AndAlso pres.Windows.Count = 0 Then pres.Close()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("CloseSource failed.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The colour settings' menus show the last colours the user picked.
    ''' </summary>
    Public Overridable Sub UpdateColorSettingsDynamicMenu()
        Try
            mMenus.CreateDMMenus()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("UpdateColorSettingsDynamicMenu failed.", ex)
        End Try
    End Sub

End Class
End Namespace
