''' <summary>
''' The link product's commands, as the dispatcher (RensaLor's XLinkDispatcher) calls them. Each
''' one catches and logs its exceptions, so none is thrown back to its caller.
''' </summary>
Public Class iGlobal

    ''' <summary>
    ''' Whether the cells from the active cell down (vVertical) or across are empty; when not,
    ''' False and the reason in rErrorMessage.
    ''' </summary>
    Public Function CheckIfCellsAreAvailable(ByVal vNumberOfCellsToCheck As Short, ByVal vVertical As Boolean, ByRef rErrorMessage As Object) As Boolean
        Dim lMessage As String = CStr(rErrorMessage)
        CheckIfCellsAreAvailable = mTools.CheckIfCellsAreAvailable(vNumberOfCellsToCheck, vVertical, lMessage)
        rErrorMessage = lMessage
    End Function

#Region "Links"

    ''' <summary>The pieces of every linked cell of the workbook (the task pane's link list).</summary>
    Public Function ExportLinkInfoFromWkb(ByVal vWkb As Microsoft.Office.Interop.Excel.Workbook) As LinkItemPieceCollection
        Try
            Return LinkItemPieceCollection.CreateFromLinkItems(mTools.LinkedItems(vWkb), Nothing)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
        Return New LinkItemPieceCollection
    End Function

    ''' <summary>
    ''' A source sent from the source document manager, written into the active cell and linked
    ''' (see mFmlaBar.UpdateFromIE); rChooseOperator is not changed.
    ''' </summary>
    Public Function UpdateFromIE(ByVal vSourceInfo As String, ByVal vIsInTableMode As Boolean, Optional ByVal vNewOperator As String = "",
                                 Optional ByVal vMoveDown As Boolean = True, Optional ByRef rErrMsg As String = "",
                                 Optional ByVal vReplaceContents As Boolean = False, Optional ByRef rCellContents As String = "",
                                 Optional ByVal visContext As Boolean = False, Optional ByRef rTransferOption As Integer = 0,
                                 Optional ByRef rChooseOperator As Boolean = False, Optional ByVal vStyleVar As Object = Nothing) As Boolean
        Try
            Return mFmlaBar.UpdateFromIE(vSourceInfo, vIsInTableMode, vNewOperator, vMoveDown, rErrMsg, vReplaceContents, rCellContents, visContext, rTransferOption, vStyleVar)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            rErrMsg = ex.Message
        End Try
        Return False
    End Function

    ''' <summary>A formula from the formula builder with its linked parts; the cell is replaced.</summary>
    Public Function UpdateFromXLinkApp(ByVal vFormula As String, ByVal vLinkedPartsVar As Object, Optional ByVal vMoveDown As Boolean = True, Optional ByRef rErrMsg As String = "") As Boolean
        Return UpdateFromXLinkApp2(vFormula, vLinkedPartsVar, vMoveDown, rErrMsg, True)
    End Function

    Public Function UpdateFromXLinkApp2(ByVal vFormula As String, ByVal vLinkedPartsVar As Object, Optional ByVal vMoveDown As Boolean = True, Optional ByRef rErrMsg As String = "",
                                        Optional ByVal vReplaceContents As Boolean = False, Optional ByRef rCellContents As String = "") As Boolean
        Try
            Return mFmlaBar.UpdateFromXLinkApp2(vFormula, vLinkedPartsVar, vMoveDown, rErrMsg, vReplaceContents, rCellContents)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            rErrMsg = ex.Message
        End Try
        Return False
    End Function

    ''' <summary>A table's cells from the active cell on (vIsInTableMode and vBatchMode change nothing here).</summary>
    Public Function UpdateAreaFromDMTable(ByVal vTable As Object, ByVal vIsInTableMode As Boolean, Optional ByRef rErrMsg As String = "",
                                          Optional vReplaceContents As Boolean = False, Optional vBatchMode As Boolean = False) As Boolean
        Try
            Return mFmlaBar.UpdateAreaFromDMTable(vTable, rErrMsg, vReplaceContents)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            rErrMsg = ex.Message
        End Try
        Return False
    End Function

    Public Function FmlaPieceCount(ByVal vFormula As String, ByVal vFmlaPiece As String) As Integer
        Try
            Return mFmlaBar.FmlaPieceCount(vFormula, vFmlaPiece)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
        Return 0
    End Function

    Public Sub UnlinkSelectedCells()
        Try
            mTools.UnlinkSelectedCells()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>Drops the active workbook's link data that no cell holds any more.</summary>
    Public Sub CleanUpLinkingMetaData()
        Try
            mStore.CleanUpLinkingMetaData(mDOM.HostApp.ActiveWorkbook)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub ShowLinkedItems()
        ShowLinkedItemsIn(dmLinkedItemWizardModeType.Selection)
    End Sub

    Public Sub ShowLinkedItemsWorkBook()
        ShowLinkedItemsIn(dmLinkedItemWizardModeType.Workbook)
    End Sub

    Private Sub ShowLinkedItemsIn(vMode As dmLinkedItemWizardModeType)
        Try
            mTools.ShowLinkedItems(vMode)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub ShowXLinkViewSource()
        Try
            mFmlaBar.ViewSource()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Edits the source of the active cell's part vLinkedPartIdx (from 1); vPosition, the place in
    ''' the formula the edit started from, is not needed to find it.
    ''' </summary>
    Public Sub XLinkEditSource(ByVal vPosition As Integer, ByVal vLinkedPartIdx As Integer)
        Try
            mFmlaBar.EditSource(vLinkedPartIdx)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The product's macros by number: 0 creates a formula with an external link, 3 edits the
    ''' active cell's source, 14 launches the source document manager.
    ''' </summary>
    Public Sub RunMacro(ByVal vIndex As Object)
        Try
            Select Case CInt(vIndex)
                Case 0
                    mFmlaBar.CreateFormulaWithExternalLink()
                Case 3
                    mFmlaBar.EditSource(1)
                Case 14
                    mFmlaBar.LaunchSourceDocumentManager("")
                Case Else
                    EvtaTra.Utilities.Logger.LogError("No XLink macro " & CStr(vIndex))
            End Select
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub XLinkOptions()
        Try
            mTools.XLinkOptions()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub ShowHelp()
        Try
            mTools.ShowHelp()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

#End Region

#Region "Cut, Copy, Paste And Fill"

    Public Sub DMCut()
        mCutCopyPaste.DMCutCopy(True)
    End Sub

    Public Sub DMCopy()
        mCutCopyPaste.DMCutCopy(False)
    End Sub

    Public Sub DMPaste()
        mCutCopyPaste.DMPaste()
    End Sub

    ''' <summary>The ribbon's and hot keys' cut, copy and paste (the same commands).</summary>
    Public Sub DMCutFromCoi()
        DMCut()
    End Sub

    Public Sub DMCopyFromCoi()
        DMCopy()
    End Sub

    Public Sub DMPasteFromCoi()
        DMPaste()
    End Sub

    Public Sub DMCopyPicture()
        mCutCopyPaste.DMCopyPicture()
    End Sub

    Public Sub DMMoveSheet()
        mCutCopyPaste.DMMoveSheet()
    End Sub

    Public Sub DMInsertCopiedCells()
        mCutCopyPaste.DMInsertCopiedCells()
    End Sub

    Public Sub DMFillUp()
        mCutCopyPaste.DMFill("Up")
    End Sub

    Public Sub DMFillDown()
        mCutCopyPaste.DMFill("Down")
    End Sub

    Public Sub DMFillLeft()
        mCutCopyPaste.DMFill("Left")
    End Sub

    Public Sub DMFillRight()
        mCutCopyPaste.DMFill("Right")
    End Sub

#End Region

End Class
