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
  Private Const gcShowLinksSel As String = "Selected Cells"
  Private Const gcShowLinksSht As String = "Active Sheet"
  Private Const gcShowLinksWkb As String = "Entire Workbook"
  Private Const gcShowLinksTestLength As Integer = 10

  Private gLinkObjects As LinkItemPieceCollection
  Private gHndlEvents As Boolean
  Private gOriginalSelection As Microsoft.Office.Interop.Excel.Range
  Private gSelectedAddress As String 'I can't seem to store a range object so I'll store its address as a string
  Private gReOpen As Boolean

  Private gLinkedItemWizardForm As New XLinkedItems

  Public Sub SaveFormState(ByVal vTop As Integer, ByVal vLeft As Integer, ByVal vHeight As Integer, ByVal vWidth As Integer)

  End Sub

  Public Sub RestoreFormState()

  End Sub

  Public Sub CloseForm()
    If gLinkedItemWizardForm IsNot Nothing Then
      gLinkedItemWizardForm.CloseForm()
    End If
  End Sub

  ''' <summary>
  ''' Unlink is offered only when at least one item is selected and none is a CommentEntry. An empty
  ''' selection or any error gives False.
  ''' </summary>
  Public ReadOnly Property SelectionSupportsUnlinkOperation As Boolean Implements IXLinkItemsEventHandlers.SelectionSupportsUnlinkOperation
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
  ''' True only when exactly one item is selected and it is a cLinkInfo.
  ''' </summary>
  Public ReadOnly Property SelectionSupportsSourceOperation As Boolean Implements IXLinkItemsEventHandlersEnhanced.SelectionSupportsSourceOperation
    Get
      Try
        Dim linkItems As Collection = SelLinkObjects(False)

        If linkItems.Count = 0 OrElse linkItems.Count > 1 Then Return False

        ' Collection indexes from 1, so Item(1) is the single selected element.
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
  ''' True only when the selection is not empty and every item is a comment or context link. Each
  ''' element is cast to ILinkedItemPiece, so any other type throws, is logged and gives False.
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
  ''' This checks every loaded link object, not just the selection. If gLinkObjects is Nothing, the
  ''' loop throws and the result is False.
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
      ' An empty or mixed selection shows a message and exports nothing.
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

  ''' <summary>
  ''' There is no selection check here. Every comment and context link in gLinkObjects is exported,
  ''' even if the list is empty.
  ''' </summary>
  Public Sub ExportAllCommentsAndContextLinks() Implements IXLinkItemsEventHandlersEnhanced.ExportAllCommentsAndContextLinks
    Try
      Dim helper As New CommentHelper(GetAllCommentsAndContextLinks)
      helper.ExportToExcel()
    Catch ex As Exception
      LogError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Errors are logged and the items gathered so far are returned. Callers always get a list, which
  ''' may be partial or empty.
  ''' </summary>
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
End Class
