' Holds per-page state for an MSHTML document: cached HTML with a dirty flag, highlighted and
' selected text ranges, the last table and paragraph found, and keyword-search positions. On a
' double-click, the page first checks that gDMBHO can handle the event and that the event lies on
' text that can be selected. Only then, and only if asked, does it send the page source through
' gDMBHO and log usage. Disposal clears the element-index cache, drops gDMBHO and releases the
' keyword-search cache, in that order.
Imports mshtml 'ALL OF MSHTML IS IN THE MSHTML NAMESPACE
Imports EvtaTra
Partial Public Class cDMHTMLPage
  Inherits DisposableBase
  Const gcData As String = "Data"
  Const gcDoc As String = "Doc"
  Const gcRegTemp As String = "Temp"
  Private gHTMLDoc As HTMLDocument
  Private gURL As String
  Public DMFrames As Collection
  Public Dirty As Boolean 'True when a change occurs that requires new HTML to be cached
  Private gDidInnerText As Boolean
  Private gInnerText As String
  Private gDidCleanup As Boolean
  Public CacheHTML As String
  Public HighlightedDMTR As ITextRange
  Public PrevHighlightedDMTR As ITextRange
  Public SelectedDMTR As ITextRange
  Public LastTable As IHTMLTable
  Public LastParagraph As IHTMLElement
  Public LastElementIdxParent As IHTMLElement
  Public LastElementIdxSiblings As Collection
  Public RevertTableSearchObj As cSearch
  Public RevertParaSearchObj As cSearch
  Public SearchTermTxtRangeCollection As Collection
  'keywordsearch
  'Store the current highlightedtext range and newly obtained highlighted text range
  Private gCurrentHighlightedDMTRTable As iDMTextRange
  Private gNextHighlightedDMTRTable As iDMTextRange
  Private gCurrentHighlightedDMTRTableHeader As iDMTextRange
  Private gNextHighlightedDMTRTableHeader As iDMTextRange
  Private gHighLightedTableHeader As IHTMLElement
  Private gNextImportantTableHeader As IHTMLElement
  Private gCurrentHighlightedDMTRPara As iDMTextRange
  Private gNextHighlightedDMTRPara As iDMTextRange
  ''' <summary>
  ''' Read only through NumberOfSearchMatches and CurrentSearchResultIndex, so outside code cannot
  ''' move the search position directly.
  ''' </summary>
  Private gTermTotalCount As Integer
  Private gTermCurrentPos As Integer

  Private gDMBHO As iDMBHO

  Public Sub New()
    MyBase.New()
    Class_Initialize_Renamed()
  End Sub
  ReadOnly Property CurrentSearchResultIndex() As Integer
    Get
      Return gTermCurrentPos
    End Get
  End Property
  ReadOnly Property NumberOfSearchMatches() As Integer
    Get
      Return gTermTotalCount
    End Get
  End Property
  <System.Diagnostics.DebuggerStepThrough()>
  Private Function EventDMTR(
                        vEventObj As IHTMLEventObj,
                        Optional ByRef rElement As IHTMLElement = Nothing _
                        ) As iDMTextRange
    'returns a text or table element OR RTE (ill-formed table) under the specified event
    ' if no table - text or nothing
    ' if text under table - nothing (vs. dmTable w/no rows or columns)
    On Error GoTo ErrHandler
    If vEventObj Is Nothing Then Exit Function
    rElement = mHTML.RelevantElement(vEventObj.srcElement, mHTML.dmRelevantHTMLTags.dmTextOrTableRelated, "", Nothing)
    If rElement Is Nothing Then Exit Function
    If rElement.document Is Nothing Then Exit Function
    If rElement.document.body Is Nothing Then Exit Function
    Dim vTextRange As IHTMLTxtRange
    ' When body is DBNull, the text range comes from the document cast to HTMLDocument, and
    ' FormatBlock is run on it with an empty value before use.
    If IsDBNull(rElement.document.body) Then
      vTextRange = DirectCast(DirectCast(rElement.document, HTMLDocument).body, IHTMLBodyElement).createTextRange()
      vTextRange.execCommand("FormatBlock", False, "")
    Else
      vTextRange = rElement.document.body.createTextRange
    End If
    If vTextRange Is Nothing Then Exit Function
    ' Collapses the range to the event's x and y, so its text is whatever lies at the clicked
    ' point.
    MoveToTextRangePoint(vTextRange, vEventObj.x, vEventObj.y)
    ' A range is built only when no text was found under the point. It is then moved to a numeric
    ' value before its parent element is checked.
    If Len(vTextRange.text) <= 0 Then 'NOT XL - no text under event
      Dim vTextEventDMTR As iDMTextRange = mHTML.NewDMTextRange(Me.gDMBHO, vTextRange, Nothing, -1, -1)
      If vTextEventDMTR Is Nothing Then Exit Function
      vTextEventDMTR.MoveToNumericValue()
      ' Ranges whose parent is an anchor are dropped, so a click on a link yields Nothing.
      If vTextEventDMTR.HTMLTxtRange.parentElement().tagName <> "A" Then
        EventDMTR = vTextEventDMTR
      End If
    End If
    Exit Function
' Errors land here with the result still unset, so any failure returns Nothing rather than
' throwing.
ErrHandler:
  End Function

  Public Sub NotifyDocumentDoubleClick(Optional ByVal shouldSend As Boolean = True)
    On Error GoTo ErrHandler
    If Not BhoCanHandleEvent() Then Exit Sub
    Dim vEventObj As mshtml.IHTMLEventObj
    Dim vLinkTableProperties As Boolean
    vEventObj = Me.EventObject
    If vEventObj Is Nothing Then Exit Sub
    ' AndAlso means SelectAppropriate runs, and may change the selection, only when the event is
    ' on text.
    If OnText(vEventObj) AndAlso _
      (SelectAppropriate(vEventObj, True, True) Or _
      vLinkTableProperties) Then
      'Send the data when a number is double clicked
      If shouldSend Then
        gDMBHO.SendHtmlSource("", False, False)
        gDMBHO.LogUsage("DoubleClickExportValueHTML", iDMBHO.EventSource.Mouse, gDMBHO.NavigationMode, "SendSource")
      End If

      ' Handled double-clicks stop bubbling so outer handlers do not act on them as well;
      ' unhandled ones are passed on.
      vEventObj.cancelBubble = True
    Else
      vEventObj.cancelBubble = False
    End If
    Exit Sub
ErrHandler:
    ' Errors are only logged; the event's bubbling state stays as last set.
    EvtaTra.Utilities.Logger.LogError(Err.Description)
  End Sub

  Protected Overrides Sub OnDispose()
    ClearLastElementIdxCache()
    gDMBHO = Nothing
    ReleaseKeyWordSearchCache()
  End Sub
End Class
