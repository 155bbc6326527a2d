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

End Module
