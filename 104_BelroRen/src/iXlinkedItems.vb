' Drives the linked item wizard form over one shared list of pieces, gLinkObjects. Show or
' ShowLinkObjects sets the list, and UpdateList writes one row per piece, keyed by its 1-based
' position. SelLinkObjects turns the form's selected keys back into pieces, and every handler the
' form calls uses it: selection tests, export, unlink, item click and source lookups. UnLink
' removes pieces from the shared list and lists it again, so the keys stay matched to positions.
Imports DMInterfaces
Imports DMLinkLibB
Imports DMVBLibB
Imports BelroRen.Comments
Imports BelreVo.BelroRen.LinkedItemWizardForm
Imports EvtaTra.Utilities.Logger
Imports SDMUtilities.Properties
Imports DMUtilities
Imports EvtaTra.Utilities.ExtensionMethods

Partial Public Class iXlinkedItems : Implements IXLinkItemsEventHandlersEnhanced
  Private Const gcAllSourceDocs As String = "  -- All source files --"
  ''' <summary>
  ''' Entries of the "Show links in" list, in the order Show indexes them by mode.
  ''' </summary>
  Private Const gcShowLinksSel As String = "Selected Cells"
  Private Const gcShowLinksSht As String = "Active Sheet"
  Private Const gcShowLinksWkb As String = "Entire Workbook"
  ''' <summary>
  ''' Show cuts the chosen entry to this many characters before passing it with the full list. For
  ''' example, "Entire Workbook" becomes "Entire Wor".
  ''' </summary>
  Private Const gcShowLinksTestLength As Integer = 10

  ''' <summary>
  ''' Nothing until a list is shown. A row key k stands for the item at index k - 1.
  ''' </summary>
  Private gLinkObjects As LinkItemPieceCollection
  Private gHndlEvents As Boolean
  Private gOriginalSelection As Microsoft.Office.Interop.Excel.Range
  Private gSelectedAddress As String 'I can't seem to store a range object so I'll store its address as a string
  Private gReOpen As Boolean

  ''' <summary>
  ''' One form object for the life of this handler, reused by every Show.
  ''' </summary>
  Private gLinkedItemWizardForm As New XLinkedItems

  Public Sub SaveFormState(ByVal vTop As Integer, ByVal vLeft As Integer, ByVal vHeight As Integer, ByVal vWidth As Integer) Implements IXLinkItemsEventHandlers.SaveFormState

  End Sub

  Public Sub RestoreFormState() Implements IXLinkItemsEventHandlers.RestoreFormState

  End Sub

  Public Sub CloseForm()
    If gLinkedItemWizardForm IsNot Nothing Then
      gLinkedItemWizardForm.CloseForm()
    End If
  End Sub

  ''' <summary>
  ''' True only when something is selected and none of it is a CommentEntry.
  ''' </summary>
  Public ReadOnly Property SelectionSupportsUnlinkOperation As Boolean Implements IXLinkItemsEventHandlersEnhanced.SelectionSupportsUnlinkOperation
    Get
      Try
        Dim linkItems As Collection = SelLinkObjects(False)

        If linkItems.Count = 0 Then Return False

        For Each linkItem As Object In linkItems
          If TypeOf linkItem Is CommentEntry Then
            Return False
          End If
        Next

        Return True
      Catch ex As Exception
        LogError(ex)
      End Try

      Return False
    End Get
  End Property

  ''' <summary>
  ''' True only for exactly one selected piece, and only when it is a cLinkInfo.
  ''' </summary>
  Public ReadOnly Property SelectionSupportsSourceOperation As Boolean Implements IXLinkItemsEventHandlersEnhanced.SelectionSupportsSourceOperation
    Get
      Try
        Dim linkItems As Collection = SelLinkObjects(False)

        If linkItems.Count = 0 OrElse linkItems.Count > 1 Then Return False

        If TypeOf linkItems.Item(1) Is cLinkInfo Then
          Return True
        Else
          Return False
        End If

      Catch ex As Exception
        LogError(ex)
      End Try

      Return False
    End Get
  End Property

  ''' <summary>
  ''' Each selected item is treated as an ILinkedItemPiece. The result is True only when at least
  ''' one is selected and all are comments or context links.
  ''' </summary>
  Public ReadOnly Property OnlyCommentsOrContextLinksSelected As Boolean Implements IXLinkItemsEventHandlersEnhanced.OnlyCommentsOrContextLinksSelected
    Get
      Try
        Dim linkItems As Collection = SelLinkObjects(False)

        If linkItems.Count = 0 Then Return False

        For Each linkItem As ILinkedItemPiece In linkItems
          If linkItem.IsCommentOrContext = False Then Return False
        Next

        Return True
      Catch ex As Exception
        LogError(ex)
      End Try

      Return False
    End Get
  End Property

  ''' <summary>
  ''' Looks at the whole list, not the selection.
  ''' </summary>
  Public ReadOnly Property AnyCommentsOrContextLinksAvailable As Boolean Implements IXLinkItemsEventHandlersEnhanced.AnyCommentsOrContextLinksAvailable
    Get
      Try
        For Each linkItem As ILinkedItemPiece In gLinkObjects
          If linkItem.IsCommentOrContext Then
            Return True
          End If
        Next

        Return False
      Catch ex As Exception
        LogError(ex)
      End Try

      Return False
    End Get
  End Property

  Public ReadOnly Property AnyCommentsOrContextLinksSelected As Boolean Implements IXLinkItemsEventHandlersEnhanced.AnyCommentsOrContextLinksSelected
    Get
      Try
        Return GetSelectedCommentsAndContextLinks().Count > 0
      Catch ex As Exception
        LogError(ex)
      End Try

      Return False
    End Get
  End Property

  Public Sub ExportSelectedCommentsAndContextLinks() Implements IXLinkItemsEventHandlersEnhanced.ExportSelectedCommentsAndContextLinks
    Try
      ' Refuses with a message unless the selection is non-empty and made only of comments and
      ' context links.
      If Not OnlyCommentsOrContextLinksSelected Then
        Call iScreen.DMMsgBox("", Resource.CommentExportInvalidSelectionMessage)
        Return
      End If

      Dim helper As New CommentHelper(GetSelectedCommentsAndContextLinks)
      helper.ExportToExcel()
    Catch ex As Exception
      LogError(ex)
    End Try
  End Sub

  Public Sub ExportAllCommentsAndContextLinks() Implements IXLinkItemsEventHandlersEnhanced.ExportAllCommentsAndContextLinks
    Try
      ' Takes comments and context links from the whole list, whatever is selected.
      Dim helper As New CommentHelper(GetAllCommentsAndContextLinks)
      helper.ExportToExcel()
    Catch ex As Exception
      LogError(ex)
    End Try
  End Sub

  Private Function GetSelectedCommentsAndContextLinks() As List(Of ILinkedItemPiece)
    Dim result As New List(Of ILinkedItemPiece)

    Try
      For Each linkItem As ILinkedItemPiece In SelLinkObjects(False)
        If linkItem.IsCommentOrContext Then
          result.Add(linkItem)
        End If
      Next
    Catch ex As Exception
      LogError(ex)
    End Try

    Return result
  End Function

  Private Function GetAllCommentsAndContextLinks() As List(Of ILinkedItemPiece)
    Dim result As New List(Of ILinkedItemPiece)

    Try
      For Each linkItem As ILinkedItemPiece In gLinkObjects
        If linkItem.IsCommentOrContext Then
          result.Add(linkItem)
        End If
      Next
    Catch ex As Exception
      LogError(ex)
    End Try

    Return result
  End Function

  ''' <summary>
  ''' The pieces (link parts and comments) of the rows selected in the form, by their keys (the
  ''' pieces' 1-based positions in the list); vAll takes every piece listed.
  ''' </summary>
  Private Function SelLinkObjects(vAll As Boolean) As Collection
    ' Result is a 1-based Collection, so callers read the first item as linkItems(1).
    Dim result As New Collection
    If gLinkObjects Is Nothing Then Return result
    If vAll Then
      For Each piece In gLinkObjects
        result.Add(piece)
      Next
      Return result
    End If
    ' Keys that are not whole numbers, or that fall outside 1 to Count, are skipped. For example,
    ' keys "2" and "7" over 5 pieces return only the piece at index 1.
    For Each key In gLinkedItemWizardForm.GetSelectedItemKeys()
      Dim index As Integer
      If Integer.TryParse(key, index) AndAlso index >= 1 AndAlso index <= gLinkObjects.Count Then result.Add(gLinkObjects(index - 1))
    Next
    Return result
  End Function

  ''' <summary>
  ''' Shows the wizard over Excel's window with the pieces of the linked items given, the part of
  ''' the workbook they come from (vMode) chosen in its "Show links in" list.
  ''' </summary>
  Friend Sub Show(vLinkObjects As LinkItemPieceCollection, vMode As dmLinkedItemWizardModeType)
    Dim lShowLinksIn As String() = {gcShowLinksSel, gcShowLinksSht, gcShowLinksWkb}
    ' A mode value n picks the nth entry, and values below 1 pick the first.
    gLinkedItemWizardForm.SetUpShowLinksFromDropdown(Left(lShowLinksIn(Math.Max(CInt(vMode), 1) - 1), gcShowLinksTestLength), gcShowLinksTestLength, lShowLinksIn)
    ' The list is filled before the form starts, which gets this handler for its callbacks and
    ' Excel's window handle.
    ShowLinkObjects(vLinkObjects)
    gLinkedItemWizardForm.InitLinkedItemsForm(Me, mDOM.HostApp.Hwnd)
  End Sub

  ''' <summary>
  ''' Lists the pieces of the linked items given (one row a piece, numbered from 1).
  ''' </summary>
  Public Sub ShowLinkObjects(vLinkObjects As LinkItemPieceCollection)
    gLinkObjects = vLinkObjects
    UpdateList()
  End Sub

  Public Sub UpdateList() Implements IXLinkItemsEventHandlers.UpdateList
    gLinkedItemWizardForm.ClearLinkedItemList()
    If gLinkObjects Is Nothing Then Return
    ' Row keys run from 1 while the collection is indexed from 0.
    For i = 1 To gLinkObjects.Count
      Dim subItems = SDMUtilities.Utilities.LinkedItemHelper.GetPropertyList(gLinkObjects(i - 1)).ToArray()
      gLinkedItemWizardForm.AddListItem(i, subItems)
    Next
  End Sub

  ''' <summary>
  ''' Selects the cell of the one item selected in the list.
  ''' </summary>
  Public Sub ItemClicked(updateFormulaBar As Boolean) Implements IXLinkItemsEventHandlers.ItemClicked
    Dim linkItems = SelLinkObjects(False)
    ' With no selection, or several rows selected, nothing is selected in the sheet.
    If linkItems.Count <> 1 Then Return
    Dim cell As Microsoft.Office.Interop.Excel.Range = CType(linkItems(1), ILinkedItemPiece).ParentCell
    If cell IsNot Nothing Then cell.Select()
  End Sub

  Public Sub ViewSource(updateFormulaBar As Boolean) Implements IXLinkItemsEventHandlers.ViewSource
    ItemClicked(updateFormulaBar)
  End Sub

  Public Sub EditSource() Implements IXLinkItemsEventHandlers.EditSource
    ItemClicked(False)
  End Sub

  ''' <summary>
  ''' Marks the selected link pieces deleted and lists the rest.
  ''' </summary>
  Public Sub UnLink() Implements IXLinkItemsEventHandlers.UnLink
    If Not SelectionSupportsUnlinkOperation Then Return
    ' The selection is gathered once before the loop, so removing pieces from gLinkObjects does
    ' not alter what is iterated.
    For Each piece As ILinkedItemPiece In SelLinkObjects(False)
      piece.Deleted = True
      gLinkObjects.Remove(piece)
    Next
    ' Removal shifts positions, so the rows are rebuilt to renumber their keys.
    UpdateList()
  End Sub

  ''' <summary>
  ''' True when every selected piece has lost its source (its source file is unknown).
  ''' </summary>
  Public Function OnlyLimboSelected() As Boolean Implements IXLinkItemsEventHandlers.OnlyLimboSelected
    Dim linkItems = SelLinkObjects(False)
    If linkItems.Count = 0 Then Return False
    For Each piece As ILinkedItemPiece In linkItems
      ' A comment or context link, or any piece that still names a source file, makes the result
      ' False.
      If piece.IsCommentOrContext OrElse piece.SourceFileFullName <> "" Then Return False
    Next
    Return True
  End Function

  Public Function FileFullName() As String Implements IXLinkItemsEventHandlers.FileFullName
    Dim linkItems = SelLinkObjects(False)
    If linkItems.Count = 0 Then Return ""
    ' Gives the source file of the first selected piece only.
    Return CType(linkItems(1), ILinkedItemPiece).SourceFileFullName
  End Function

  Public Sub Approve() Implements IXLinkItemsEventHandlers.Approve
    CloseForm()
  End Sub

  Public Sub CloseLiw() Implements IXLinkItemsEventHandlers.CloseLiw
    CloseForm()
  End Sub

  Public Sub EditDocDefn(fileIndex As Integer) Implements IXLinkItemsEventHandlers.EditDocDefn
    gLinkedItemWizardForm.SetEditDocDefnState()
  End Sub

  Public Sub HelpClick(winHwnd As Integer) Implements IXLinkItemsEventHandlers.HelpClick
    DMVBLibB.OnlineAssistantConnector.LaunchOnlineHelp(dmXLinkOnlineHelpModule, dmXLinkOnlineHelpTopicLIW)
  End Sub

  Public Sub SelectAll() Implements IXLinkItemsEventHandlers.SelectAll
    gLinkedItemWizardForm.SelectAllItems(True)
  End Sub

  Public Sub AutoFit() Implements IXLinkItemsEventHandlers.AutoFit
    gLinkedItemWizardForm.AutosizeColumns()
  End Sub

  Public Sub MaxMinWidth() Implements IXLinkItemsEventHandlers.MaxMinWidth
    ' Same as AutoFit: the columns are resized to their contents.
    gLinkedItemWizardForm.AutosizeColumns()
  End Sub
End Class
