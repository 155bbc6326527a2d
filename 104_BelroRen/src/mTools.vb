' Worksheet tools behind the add-in's commands. CheckIfCellsAreAvailable walks from the active
' cell to test that target cells are empty. LinkedItems turns mStore's linked cells into linked
' items, which ShowLinkedItems and UnlinkSelectedCells scope to the selection, the active sheet or
' the whole workbook. gLinkedItemObj keeps the last wizard object referenced after ShowLinkedItems
' returns.
Imports Microsoft.Office.Interop.Excel

Module mTools
    Private gLinkedItemObj As iXlinkedItems

    Public Function CheckIfCellsAreAvailable(vNumberOfCellsToCheck As Short,
                                             vVertical As Boolean,
                                             ByRef rErrorMessage As String) As Boolean


        On Error GoTo ErrorHandler

        Dim rRng As Range
        rRng = GetActiveCell(rErrorMessage)
        ' With no active cell, GetActiveCell has already set the message, and the function returns
        ' its default False.
        If rRng Is Nothing Then Exit Function
        Dim i As Integer
        For i = 1 To vNumberOfCellsToCheck
            ' Tests the displayed text. The first non-empty cell ends the check with False;
            ' checking 3 cells vertically from A1 looks at A1, A2 and A3.
            If rRng.Text <> "" Then Exit Function
            If vVertical Then
                rRng = rRng.Offset(1, 0)
            Else
                rRng = rRng.Offset(0, 1)
            End If
        Next i

        CheckIfCellsAreAvailable = True

        Exit Function
' Any error is logged, and the result stays False.
ErrorHandler:
        EvtaTra.Utilities.Logger.LogError(Err.Description)
    End Function

  Private Function GetActiveCell(ByRef rErrorMessage As String) As Microsoft.Office.Interop.Excel.Range
    On Error GoTo errHandlerPoint
    Dim rRng As Microsoft.Office.Interop.Excel.Range

        With mDOM.HostApp.ActiveWindow
            rRng = .ActiveCell
            ' Jumps to the same message that an error inside the With block would set.
            If rRng Is Nothing Then GoTo errHandlerPoint
        End With

        GetActiveCell = rRng
        Exit Function
errHandlerPoint:
        rErrorMessage = "There is no active cell available. Please select a cell before exporting."
    End Function

    ''' <summary>
    ''' The linked items of the workbook's linked cells (in vWithin only, when given).
    ''' </summary>
    Public Function LinkedItems(vWkb As Workbook, Optional vWithin As Range = Nothing) As Collection
        Dim lItems As New Collection
        For Each lCell In mStore.LinkedCells(vWkb, vWithin)
            ' Cells whose link data is empty or fails to load give Nothing and are skipped, so
            ' there may be fewer items than cells.
            Dim lItem = mStore.LinkedItemForCell(lCell)
            If lItem IsNot Nothing Then lItems.Add(lItem)
        Next
        Return lItems
    End Function

    ''' <summary>
    ''' The linked item wizard for the links of the selection, the active sheet or the workbook.
    ''' </summary>
    Public Sub ShowLinkedItems(vMode As dmLinkedItemWizardModeType)
        Dim lWithin As Range = Nothing
        ' Any other mode leaves lWithin as Nothing, so the whole active workbook is used.
        Select Case vMode
            Case dmLinkedItemWizardModeType.Selection : lWithin = mDOM.HostApp.Selection
            Case dmLinkedItemWizardModeType.Sheet : lWithin = mDOM.HostApp.ActiveSheet.Cells
        End Select
        gLinkedItemObj = New iXlinkedItems
        ' Passing Nothing leaves the pieces without document definitions. Items with no full text
        ' are unlinked while the list is built.
        gLinkedItemObj.Show(LinkItemPieceCollection.CreateFromLinkItems(LinkedItems(mDOM.HostApp.ActiveWorkbook, lWithin), Nothing), vMode)
    End Sub

    ''' <summary>Takes the links off the selected cells; their values stay.</summary>
    Public Sub UnlinkSelectedCells()
        For Each lItem As DMLinkLibB.iLinkedItem In LinkedItems(mDOM.HostApp.ActiveWorkbook, mDOM.HostApp.Selection)
            lItem.Unlink()
        Next
    End Sub

    ''' <summary>The product's options form, over Excel's window.</summary>
    Public Sub XLinkOptions()
        ' The form gets Excel's window handle as its owner.
        Dim lForm As New fXLinkingOptions(New IntPtr(mDOM.HostApp.Hwnd))
        lForm.ShowDialog()
    End Sub

    ''' <summary>The online help's overview of linking.</summary>
    Public Sub ShowHelp()
        DMVBLibB.OnlineAssistantConnector.LaunchOnlineHelp(dmXLinkOnlineHelpModule, dmXLinkOnlineHelpTopicOverview)
    End Sub

End Module
