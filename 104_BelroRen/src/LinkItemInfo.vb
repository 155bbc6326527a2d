Imports DMInterfaces
Imports DMLinkLibB
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop

''' <summary>
''' Include info on our Linked Item
''' </summary>
''' <remarks>Excel only - additional info specific to the Item is included based on the Cell
'''  in which the item is located</remarks>
Public Class LinkItemInfo
  Implements ILinkItemInfo

  ''' <summary>
  ''' The search strings come from the type name and LinkType values. Renaming CommentEntry or
  ''' renumbering LinkType changes what is matched, so XML stored under the old form would stop
  ''' matching.
  ''' </summary>
  Private Class LinkItemDataSignatures

    Public ReadOnly CommentSignature As String
    Public ReadOnly ContextLinkSignature As String
    Public ReadOnly NormalLinkSignature As String

    Public Sub New()
      CommentSignature = String.Format("<{0}>", GetType(CommentEntry).Name)
      ContextLinkSignature = String.Format("T=""{0}""", Convert.ToInt32(LinkType.Context))
      NormalLinkSignature = String.Format("T=""{0}""", Convert.ToInt32(LinkType.Link))
    End Sub
  End Class

  Private ReadOnly _hasLinks As Boolean
  Private ReadOnly _hasContextLinks As Boolean
  Private ReadOnly _hasContextComments As Boolean

  ''' <summary>
  ''' Constructor - set properties based on the active cell
  ''' </summary>
  ''' <param name="cell"></param>
  Public Sub New(cell As Excel.Range)
    ' Empty cells leave all three flags False. The early exit also skips the hyperlink check
    ' below.
    If String.IsNullOrEmpty(cell.Formula) Then Exit Sub

    Dim linkItemSignatures = New LinkItemDataSignatures()

    'Note that a single cell may contain both a normal link and a context link. So we
    'we need to look for 'T="0"" (normal link) and "T="1"" (context link) OR
    'look for XML content - <CommentEntry> - meaning we have a comment present

    'check for context links and comments
    Dim linkdata = mStore.LinkDataForCell(cell, False)
    If linkdata IsNot Nothing Then

      'Decrypt the XML data (the link XML this product stores, mStore.StoreLinkedItem, is plain)
      Dim strXml As String = If(linkdata.LinkXMLEncrypted.StartsWith("<"), linkdata.LinkXMLEncrypted, mDOM.oDMVBLib.iEncrypt2(False).DMDecodeString(linkdata.LinkXMLEncrypted, EvtaTra.DMConstants.DMEncryptionKey))

      'Look for info on Link Items that are specific to a certain type of Cell
      _hasContextComments = strXml.Contains(linkItemSignatures.CommentSignature)
      ' These are plain substring checks and are independent, so one cell can set comment, context
      ' and normal flags together.
      _hasContextLinks = strXml.Contains(linkItemSignatures.ContextLinkSignature)
      _hasLinks = strXml.Contains(linkItemSignatures.NormalLinkSignature)
    End If

    'If we have hyperlinks they may comprise a normal link which may not appear in the Data
    If cell.Hyperlinks.Count > 0 Then
      ' A hyperlink sets HasLinks even when the cell has no stored link data.
      _hasLinks = True
    End If
  End Sub

  Public ReadOnly Property HasLinks As Boolean Implements ILinkItemInfo.HasLinks
    Get
      Return _hasLinks
    End Get
  End Property

  Public ReadOnly Property HasContextLinks As Boolean Implements ILinkItemInfo.HasContextLinks
    Get
      Return _hasContextLinks
    End Get
  End Property

  Public ReadOnly Property HasContextComments As Boolean Implements ILinkItemInfo.HasContextComments
    Get
      Return _hasContextComments
    End Get
  End Property
End Class
