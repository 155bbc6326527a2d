Imports Excel = Microsoft.Office.Interop.Excel

Module mFmlaBar
#Region "Modular Constants"
  ''' <summary>
  ''' These are the values BrowserMode holds.
  ''' </summary>
  Private Const gcBrowserModeNone As Integer = 0       'browser is not in "insert link" mode
  Private Const gcBrowserModeNewLink As Integer = 1    '...in "create new link" mode
  Private Const gcBrowserModeEdit As Integer = 2       '...and in "edit link" mode
  Private Const gcBrowserModeContextEdit As Integer = 3       '...and in "context edit link" mode
#End Region 'Modular Constants

#Region "Modular Variables"
  Private gLinkedCell As DMLinkLibB.iLinkedItem 'Linked item that is in edit mode.
  Private gBrowserOperator As String 'saves the user selected arithmetical/logical operator
  'Used by the linked item browser code to update linked cells from the Insert Link browser.
  Public BrowserMode As Integer     'insert link browser mode
  Public LinkedPartIdx As Integer 'Index of part within link being edited/contest edited (LinkedItem.LinkedParts(LinkedPartIdx))
#End Region 'Modular Variables

#Region "Context Link Post-Processing"
  Private Sub ExportContextLinkToCommentIfNecessary(vSource As DMLinkLibB.iSource)
    Try
      If New SDMUtilities.Utilities.XLinkSettings(oDMLinkLib.iPublic).ShouldExportContextLinkAsCommentAndLink() Then
        Dim shouldExportPDFPageNo As Boolean = New SDMUtilities.Utilities.XLinkSettings(oDMLinkLib.iPublic).ShouldExportContextLinkWithPageInfo()
        Dim strLinkDetailsMultiLine = ""
        If shouldExportPDFPageNo AndAlso oDMLinkLib.iPublic.IsSrcDocMgrPdfApp(vSource.SourceApp) Then
          Dim strInfo = GetPdfPageInfo(vSource)
          If strInfo <> "" Then
            strLinkDetailsMultiLine = strInfo & Environment.NewLine
          End If
        End If
        ' The comment holds the optional page line, then the source value, each ending in a
        ' newline.
        strLinkDetailsMultiLine &= vSource.UpdateValue(True) & Environment.NewLine
        Dim oComment As New BelroRen.Comments.CellComment(strLinkDetailsMultiLine, HostApp.ActiveCell)
        oComment.ExportToCell()
      End If
    Catch ex As Exception
      ' Failures are logged only, so the cell write that called this is not undone.
      EvtaTra.Utilities.Logger.LogError(ex)
    End Try
  End Sub

  Private Sub UpdateCellWithSource(vSource As DMLinkLibB.iSource, vStyle As DMLinkLibB.iDMStyle, vCell As Excel.Range, vPrefix As String, vAdjustment As String, vFactor As String, vIsInTableMode As Boolean)
    Dim adjustmentFactor As Double = 1
    ' An empty or unparseable factor leaves the multiplier at 1, so the value is written unscaled.
    If vFactor <> "" Then
      If Not Double.TryParse(vFactor, adjustmentFactor) Then
        adjustmentFactor = 1
      End If
    End If
    ' Non-numeric text that parses as a number with a unit is written as value times unit factor.
    ' Other text is written as is.
    If Not IsNumeric(vSource.UpdateValue(True)) Then
      ' the source value is not numeric, update the cell with the string value if no adjustment
      Dim unit As New DMUtilities.SDM.NumberWithUnit
      If DMUtilities.SDM.NumberWithUnit.TryParse(vSource.UpdateValue(True).ToString, unit) Then
        vCell.Formula = unit.Value * unit.Factor
      Else
        vCell.Formula = vSource.UpdateValue(True)
      End If
    ElseIf vPrefix <> "" Then
      vCell.Formula = vPrefix & vSource.UpdateValue(True)
    ElseIf vAdjustment = "" Then
      ' Factor applies only here and in the adjustment branch. A prefix takes precedence, so the
      ' value is written unscaled with the prefix in front.
      vCell.Formula = CDbl(vSource.UpdateValue(True)) * adjustmentFactor
    Else
      ' Example: a value of 10 with factor 1000 and adjustment "+5" gives the formula "=10000+5".
      vCell.Formula = "=" & CDbl(vSource.UpdateValue(True)) * adjustmentFactor & vAdjustment
    End If
    ' Only cells still in General format get the default style, so a format the user chose is
    ' kept. The style uses the unscaled source value.
    If GaldaTro.iRange.IsNumberFormatGeneral(vCell) Then
      ' format has not been specified, apply DM defaults using source value (no adjustment in general format)
      mFormat.ApplyDMStyleToXLCell(vCell, vStyle, False, Nothing, True, vSource.UpdateValue(True))
    End If
    ' Table mode skips the page-info comment.
    If Not vIsInTableMode Then
      ExportCommentWithPageInfo(vSource)
    End If
  End Sub

  Private Function GetPdfPageInfo(vSource As DMLinkLibB.iSource) As String
    Try
      If Not oDMLinkLib.iPublic.IsSrcDocMgrPdfApp(vSource.SourceApp) Then
        Return ""
      End If
      Dim oDocDefn As DMLinkLibB.iDocDefn = vSource.DocDefn
      Dim strFileName As String = ""
      If oDocDefn.SourceApp = DMLinkLibB.iLinkLibConst.dmSourceApp.dmSrcPDFX Then
        ' PdfX
        strFileName = oDocDefn.FdsDocName
      ElseIf oDocDefn.SourceApp = DMLinkLibB.iLinkLibConst.dmSourceApp.dmSrcWebLink Then
        ' Link using Linked Item Wizard
        strFileName = System.IO.Path.GetFileName(oDocDefn.LocationsStr) 'full path could be super long
      End If
      ' The page number is zero-based. A PDFPageNumber of 0 gives "report.pdf p. 1". Other source
      ' apps leave the file name empty, giving " p. 1".
      Return String.Format("{0} p. {1}{2}", strFileName, (vSource.PDFPageNumber + 1), Environment.NewLine)
    Catch ex As Exception
      EvtaTra.Utilities.Logger.LogError(ex)
      ' Callers treat an empty string as "no page info" and add no comment.
      Return ""
    End Try
  End Function

  Private Sub ExportCommentWithPageInfo(vSource As DMLinkLibB.iSource)
    Try
      If New SDMUtilities.Utilities.XLinkSettings(oDMLinkLib.iPublic).ShouldExportCommentWithPageInfo() _
           AndAlso oDMLinkLib.iPublic.IsSrcDocMgrPdfApp(vSource.SourceApp) Then
        Dim strPageInfo As String = GetPdfPageInfo(vSource)
        If strPageInfo <> "" Then
          Dim oComment As New BelroRen.Comments.CellComment(strPageInfo, HostApp.ActiveCell)
          oComment.ExportToCell()
        End If
      End If
    Catch ex As Exception
      EvtaTra.Utilities.Logger.LogError(ex)
    End Try
  End Sub
#End Region 'Context Link Post-Processing

#Region "Sources Sent To Excel"
  Private Const gcCellOccupiedMessage As String = "The target cell is not empty."
  Private Const gcNoActiveCellMessage As String = "There is no active cell available. Please select a cell before exporting."

  ''' <summary>
  ''' Writes a source sent by the source document manager (its XML) into the active cell and links
  ''' the cell to it. An occupied cell is left as it is (False, its contents in rCellContents)
  ''' unless vReplaceContents or the transfer option says replace; with an operator (or the append
  ''' option) the value is added to what the cell holds. A context link (visContext or the context
  ''' option) adds the source to the cell's link and keeps its value. In edit mode the edited part
  ''' takes the source.
  ''' </summary>
  Public Function UpdateFromIE(vSourceInfo As String, vIsInTableMode As Boolean, vNewOperator As String, vMoveDown As Boolean, ByRef rErrMsg As String,
                               vReplaceContents As Boolean, ByRef rCellContents As String, visContext As Boolean, ByRef rTransferOption As Integer, vStyleVar As Object) As Boolean
    Dim lSource = oDMLinkLib.iPublic.NewSourceFromXML(vSourceInfo)
    If lSource Is Nothing Then
      rErrMsg = "The source sent to Excel could not be read."
      Return False
    End If
    If BrowserMode = gcBrowserModeEdit AndAlso gLinkedCell IsNot Nothing Then Return ReplaceEditedPart(lSource)
    Dim lCell As Excel.Range = HostApp.ActiveCell
    If lCell Is Nothing Then
      rErrMsg = gcNoActiveCellMessage
      Return False
    End If
    Dim lParts As New List(Of DMLinkLibB.iLinkedPart)
    Dim lItem = mStore.LinkedItemForCell(lCell)
    If lItem IsNot Nothing Then lParts.AddRange(lItem.LinkedParts.Cast(Of DMLinkLibB.iLinkedPart))
    Dim lPart = oDMLinkLib.iPublic.NewLinkedPart(lSource, lSource.UpdateValue(True), 1)
    Dim lFormula As String = CStr(lCell.Formula)

    If visContext OrElse rTransferOption = DMLinkLibB.iLinkLibPublic.dmTransferOptions.CreateContextLink Then
      lPart.PartType = DMLinkLibB.iLinkedPart.LinkedPartType.Context
      lParts.Add(lPart)
      mStore.StoreLinkedItem(lCell, lFormula, lParts)
      ExportContextLinkToCommentIfNecessary(lSource)
      Return True
    End If

    Dim lPrefix As String = ""
    If lFormula <> "" Then
      If vNewOperator <> "" OrElse rTransferOption = DMLinkLibB.iLinkLibPublic.dmTransferOptions.Append Then
        ' Added to the cell's formula (a plain value becomes one): "=100" and "+" give "=100+120".
        lPrefix = If(lFormula.StartsWith("="), lFormula, "=" & lFormula) & If(vNewOperator = "", "+", vNewOperator)
      ElseIf vReplaceContents OrElse rTransferOption = DMLinkLibB.iLinkLibPublic.dmTransferOptions.Replace Then
        lParts.Clear()
      Else
        rCellContents = lFormula
        rErrMsg = gcCellOccupiedMessage
        Return False
      End If
    End If

    UpdateCellWithSource(lSource, TryCast(vStyleVar, DMLinkLibB.iDMStyle), lCell, lPrefix, oDMLinkLib.iPublic.AdjustmentXL, oDMLinkLib.iPublic.Factor, vIsInTableMode)
    lPart.Instance = Math.Max(1, FmlaPieceCount(CStr(lCell.Formula), CStr(lPart.CurrentValue)))
    lParts.Add(lPart)
    mStore.StoreLinkedItem(lCell, CStr(lCell.Formula), lParts)
    If vMoveDown AndAlso Not vIsInTableMode Then lCell.Offset(1, 0).Select()
    Return True
  End Function

  ''' <summary>
  ''' Writes a formula made in the source document manager's formula builder into the active cell,
  ''' linked to the parts it lists. An occupied cell is left as it is unless vReplaceContents
  ''' (False, its contents in rCellContents).
  ''' </summary>
  Public Function UpdateFromXLinkApp2(vFormula As String, vLinkedPartsVar As Object, vMoveDown As Boolean, ByRef rErrMsg As String, vReplaceContents As Boolean, ByRef rCellContents As String) As Boolean
    Dim lCell As Excel.Range = HostApp.ActiveCell
    If lCell Is Nothing Then
      rErrMsg = gcNoActiveCellMessage
      Return False
    End If
    If CStr(lCell.Formula) <> "" AndAlso Not vReplaceContents Then
      rCellContents = CStr(lCell.Formula)
      rErrMsg = gcCellOccupiedMessage
      Return False
    End If
    lCell.Formula = vFormula
    Dim lParts As New List(Of DMLinkLibB.iLinkedPart)
    If vLinkedPartsVar IsNot Nothing Then lParts.AddRange(CType(vLinkedPartsVar, IEnumerable).OfType(Of DMLinkLibB.iLinkedPart))
    If lParts.Count = 0 Then
      mStore.RemoveLinkDataForCell(lCell)
    Else
      mStore.StoreLinkedItem(lCell, vFormula, lParts)
    End If
    If vMoveDown Then lCell.Offset(1, 0).Select()
    Return True
  End Function

  ''' <summary>
  ''' Writes a table sent by the source document manager (its cells' texts, rows and columns from
  ''' 1) from the active cell on. Occupied target cells stop it (False) unless vReplaceContents.
  ''' </summary>
  Public Function UpdateAreaFromDMTable(vTable As Object, ByRef rErrMsg As String, vReplaceContents As Boolean) As Boolean
    Dim lCell As Excel.Range = HostApp.ActiveCell
    If lCell Is Nothing OrElse vTable Is Nothing Then
      rErrMsg = gcNoActiveCellMessage
      Return False
    End If
    Dim lTable As Object(,) = vTable
    ' The first pass checks the targets, the second writes them.
    For lPass = 1 To 2
      For r = 1 To UBound(lTable, 1)
        For c = 1 To UBound(lTable, 2)
          If lTable(r, c) Is Nothing Then Continue For
          Dim lTarget As Excel.Range = lCell.Offset(r - 1, c - 1)
          If lPass = 2 Then
            lTarget.Formula = lTable(r, c)
          ElseIf Not vReplaceContents AndAlso CStr(lTarget.Formula) <> "" Then
            rErrMsg = "The target cells are not empty."
            Return False
          End If
        Next
      Next
    Next
    Return True
  End Function

  ''' <summary>
  ''' How many pieces of the formula are vFmlaPiece: the instance number of a piece just added.
  ''' </summary>
  Public Function FmlaPieceCount(vFormula As String, vFmlaPiece As String) As Integer
    Dim lPieces() As GaldaTro.iFormula.FmlaPiece = Nothing
    GaldaTro.iFormula.ParseCellFormula(vFormula, lPieces, False, True)
    Return lPieces.Count(Function(p) Not p.IsOperator AndAlso String.Equals(p.ThePiece, Trim(vFmlaPiece), StringComparison.OrdinalIgnoreCase))
  End Function

  ''' <summary>
  ''' The part of the linked item in edit mode (LinkedPartIdx) takes the new source: its value in
  ''' the cell's formula (the part's instance of it) becomes the source's. Edit mode ends.
  ''' </summary>
  Private Function ReplaceEditedPart(vSource As DMLinkLibB.iSource) As Boolean
    Dim lCell As Excel.Range = CType(gLinkedCell.AppLinkedItem, iLinkedItemXL).XLRange
    Dim lPart As DMLinkLibB.iLinkedPart = gLinkedCell.LinkedParts.Item(LinkedPartIdx)
    Dim lOld As String = CStr(lPart.CurrentValue)
    Dim lNew As String = CStr(vSource.UpdateValue(True))
    Dim lPieces() As GaldaTro.iFormula.FmlaPiece = Nothing
    GaldaTro.iFormula.ParseCellFormula(CStr(lCell.Formula), lPieces, False, False)
    Dim lMatches = lPieces.Where(Function(p) Not p.IsOperator AndAlso Trim(p.ThePiece) = lOld).ToList()
    If lMatches.Count = 0 Then
      lCell.Formula = lNew
    Else
      Dim lPiece = lMatches(Math.Min(Math.Max(lPart.Instance, 1), lMatches.Count) - 1)
      lCell.Formula = Left(CStr(lCell.Formula), lPiece.StartPos - 1) & lNew & Mid(CStr(lCell.Formula), lPiece.StartPos + Len(lPiece.ThePiece))
    End If
    lPart.Source = vSource
    lPart.CurrentValue = lNew
    mStore.StoreLinkedItem(lCell, CStr(lCell.Formula), gLinkedCell.LinkedParts.Cast(Of DMLinkLibB.iLinkedPart))
    BrowserMode = gcBrowserModeNone
    gLinkedCell = Nothing
    Return True
  End Function
#End Region 'Sources Sent To Excel

#Region "Source Document Manager"
  ''' <summary>
  ''' Puts the browser in "create new link" mode and opens the source document manager, where the
  ''' user picks the source that comes back through UpdateFromIE.
  ''' </summary>
  Public Sub CreateFormulaWithExternalLink()
    BrowserMode = gcBrowserModeNewLink
    gLinkedCell = Nothing
    LaunchSourceDocumentManager("")
  End Sub

  ''' <summary>
  ''' Puts the browser in "edit link" mode for the active cell's part vLinkedPartIdx (from 1) and
  ''' opens its source; the source picked next replaces it. A cell without that part does nothing.
  ''' </summary>
  Public Sub EditSource(vLinkedPartIdx As Integer)
    Dim lItem = mStore.LinkedItemForCell(HostApp.ActiveCell)
    If lItem Is Nothing OrElse vLinkedPartIdx < 1 OrElse vLinkedPartIdx > lItem.LinkedParts.Count Then Exit Sub
    gLinkedCell = lItem
    LinkedPartIdx = vLinkedPartIdx
    BrowserMode = gcBrowserModeEdit
    LaunchSourceDocumentManager(SourceArguments(CType(lItem.LinkedParts.Item(vLinkedPartIdx), DMLinkLibB.iLinkedPart).Source))
  End Sub

  ''' <summary>Opens the source of the active cell's first linked part.</summary>
  Public Sub ViewSource()
    Dim lItem = mStore.LinkedItemForCell(HostApp.ActiveCell)
    If lItem Is Nothing OrElse lItem.LinkedParts.Count = 0 Then Exit Sub
    LaunchSourceDocumentManager(SourceArguments(CType(lItem.LinkedParts.Item(1), DMLinkLibB.iLinkedPart).Source))
  End Sub

  ''' <summary>
  ''' The source document manager's arguments for a source: its document (/url:) and PDF page
  ''' (/page:, from 1).
  ''' </summary>
  Private Function SourceArguments(vSource As DMLinkLibB.iSource) As String
    If vSource Is Nothing Then Return ""
    Dim lUrl As String = vSource.SyvarelUrl
    If vSource.DocDefn IsNot Nothing AndAlso vSource.DocDefn.DocLocations.Count > 0 Then lUrl = CStr(vSource.DocDefn.DocLocations(1))
    If String.IsNullOrEmpty(lUrl) Then Return ""
    Return """/url:" & lUrl & """ /page:" & (vSource.PDFPageNumber + 1)
  End Function

  ''' <summary>
  ''' Starts the source document manager (BelreVo.SDM.exe beside this product) with the arguments;
  ''' a running one takes them over. A failure is logged.
  ''' </summary>
  Public Sub LaunchSourceDocumentManager(vArguments As String)
    Try
      Dim lExe = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(iGlobal).Assembly.Location), "BelreVo.SDM.exe")
      Process.Start(lExe, vArguments)
    Catch ex As Exception
      EvtaTra.Utilities.Logger.LogError("The source document manager could not be started.", ex)
    End Try
  End Sub
#End Region 'Source Document Manager

End Module
