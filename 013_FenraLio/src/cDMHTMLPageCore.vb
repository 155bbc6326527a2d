Imports mshtml

''' <summary>
''' A page's state: its document and frames, the highlighted and selected ranges (with their
''' colours), the tables and paragraphs found next, the search terms marked in it, and its cached
''' markup.
''' </summary>
Partial Public Class cDMHTMLPage

  Private Sub Class_Initialize_Renamed()
    DMFrames = New Collection
    SearchTermTxtRangeCollection = New Collection
  End Sub

  Public WriteOnly Property DMBHO() As iDMBHO
    Set(ByVal vBHO As iDMBHO)
      gDMBHO = vBHO
    End Set
  End Property

  Public Property HTMLDoc() As HTMLDocument
    Get
      Return gHTMLDoc
    End Get
    Set(ByVal vDoc As HTMLDocument)
      gHTMLDoc = vDoc
      gURL = If(vDoc Is Nothing, "", oDMLinkLib.iLocation.GetURLUnencoded(vDoc))
      gDidInnerText = False
    End Set
  End Property

  ''' <summary>The address the page had when it was loaded.</summary>
  Public ReadOnly Property OrigURL() As String
    Get
      Return gURL
    End Get
  End Property

  Public ReadOnly Property IsFramesetPage() As Boolean
    Get
      Return gHTMLDoc IsNot Nothing AndAlso gHTMLDoc.body IsNot Nothing AndAlso UCase(gHTMLDoc.body.tagName) = "FRAMESET"
    End Get
  End Property

  ''' <summary>The event the page's window is handling.</summary>
  Public ReadOnly Property EventObject() As IHTMLEventObj
    Get
      If gHTMLDoc Is Nothing Then Return Nothing
      Return TryCast(CObj(gHTMLDoc.parentWindow).event, IHTMLEventObj)
    End Get
  End Property

  ''' <summary>A click on a number selects it (its paragraph highlighted); elsewhere the selection stays.</summary>
  Public Sub NotifyDocumentClick()
    If Not BhoCanHandleEvent() Then Exit Sub
    Dim lEventObj = Me.EventObject
    If lEventObj Is Nothing OrElse Not OnText(lEventObj) Then Exit Sub
    SelectAppropriate(lEventObj, True, True)
  End Sub

  ''' <summary>The number under the mouse is shown in the hover colour; the one shown before loses it.</summary>
  Public Sub NotifyDocumentMouseMove()
    If Not BhoCanHandleEvent() Then Exit Sub
    Dim lEventObj = Me.EventObject
    If lEventObj Is Nothing Then Exit Sub
    Dim lDMTR = EventDMTR(lEventObj)
    If gHoveredDMTR IsNot Nothing AndAlso (lDMTR Is Nothing OrElse Not gHoveredDMTR.IsEqual(lDMTR)) Then
      gHoveredDMTR.RevertHighlighting()
      gHoveredDMTR = Nothing
    End If
    If lDMTR Is Nothing OrElse gHoveredDMTR IsNot Nothing Then Exit Sub
    gHoveredDMTR = lDMTR
    gHoveredDMTR.Highlight(dmNumberHoverColor, False)
  End Sub

  Private gHoveredDMTR As iDMTextRange

  Private Function BhoCanHandleEvent() As Boolean
    Return gDMBHO IsNot Nothing AndAlso gDMBHO.XLinkOnForWindow
  End Function

  ''' <summary>The event happened over text or a table.</summary>
  Private Function OnText(ByVal vEventObj As IHTMLEventObj) As Boolean
    Return mHTML.RelevantElement(vEventObj.srcElement, mHTML.dmRelevantHTMLTags.dmTextOrTableRelated) IsNot Nothing
  End Function

  ''' <summary>Selects the number under the event (vSelect) and highlights its paragraph (vHighlight); False when there is none.</summary>
  Private Function SelectAppropriate(ByVal vEventObj As IHTMLEventObj, ByVal vSelect As Boolean, ByVal vHighlight As Boolean) As Boolean
    Dim lElement As IHTMLElement = Nothing
    Dim lDMTR = EventDMTR(vEventObj, lElement)
    If lDMTR Is Nothing Then Return False
    If vHighlight Then
      Dim lParagraph = lDMTR.ParagraphElement()
      HighlightDMTR2(If(lParagraph Is Nothing, Nothing, mHTML.NewDMTextRange(gDMBHO, , lParagraph)), mHTML.dmSrollIntoViewOption.dmScrollNever, False)
    End If
    If vSelect Then SelectDMTR2(lDMTR, mHTML.dmSrollIntoViewOption.dmScrollNever)
    Return True
  End Function

#Region "Highlight and selection"

  ''' <summary>Highlights vDMTR (vHighlightTable: its table's border too) in place of the highlight there was; Nothing clears it.</summary>
  Public Sub HighlightDMTR2(ByVal vDMTR As ITextRange, ByVal vScroll As mHTML.dmSrollIntoViewOption, ByVal vHighlightTable As Boolean)
    ClearHighlightedDMTR()
    HighlightedDMTR = vDMTR
    If vDMTR Is Nothing Then Exit Sub
    vDMTR.Highlight(dmSearchTermHighlightColor, vHighlightTable)
    vDMTR.ScrollIntoView(vScroll)
    Dirty = True
  End Sub

  ''' <summary>Selects vDMTR in place of the selection there was; Nothing clears it.</summary>
  Public Sub SelectDMTR2(Optional ByVal vDMTR As ITextRange = Nothing, Optional ByVal vScroll As mHTML.dmSrollIntoViewOption = mHTML.dmSrollIntoViewOption.dmScrollIfNotInView, Optional ByVal vHighlightTable As Boolean = False)
    ClearSelectedDMTR()
    SelectedDMTR = vDMTR
    If vDMTR Is Nothing Then Exit Sub
    vDMTR.Highlight(dmSelectionColor, vHighlightTable)
    vDMTR.ScrollIntoView(vScroll)
    gDMBHO.SetHighlightedDMTRStr(vDMTR.InnerText, True)
    Dirty = True
  End Sub

  Public Sub ClearHighlightedDMTR()
    If HighlightedDMTR Is Nothing Then Exit Sub
    HighlightedDMTR.RevertHighlighting()
    HighlightedDMTR.RevertTableBorderHighlighting()
    HighlightedDMTR = Nothing
  End Sub

  Public Sub ClearSelectedDMTR()
    If SelectedDMTR Is Nothing Then Exit Sub
    SelectedDMTR.RevertHighlighting()
    SelectedDMTR.RevertTableBorderHighlighting()
    SelectedDMTR = Nothing
  End Sub

  Public Sub ClearSelectionAndHighlights()
    ClearSelectedDMTR()
    ClearHighlightedDMTR()
    RevertCurrentHighlightedDMTRPara()
    ReleaseKeyWordSearchCache()
  End Sub

  Public Sub ClearLastElementIdxCache()
    LastElementIdxParent = Nothing
    LastElementIdxSiblings = Nothing
  End Sub

#End Region

#Region "Tables and paragraphs found, their key words"

  Public Property NextHighlightedDMTRTable() As iDMTextRange
    Get
      Return gNextHighlightedDMTRTable
    End Get
    Set(ByVal vDMTR As iDMTextRange)
      gNextHighlightedDMTRTable = vDMTR
    End Set
  End Property

  Public Property NextHighlightedDMTRPara() As iDMTextRange
    Get
      Return gNextHighlightedDMTRPara
    End Get
    Set(ByVal vDMTR As iDMTextRange)
      gNextHighlightedDMTRPara = vDMTR
    End Set
  End Property

  Public ReadOnly Property CurrentHighlightedDMTRPara() As iDMTextRange
    Get
      Return gCurrentHighlightedDMTRPara
    End Get
  End Property

  ''' <summary>The table found becomes the current one, with the table search's key words marked in it.</summary>
  Public Sub UpdateCurrentHighlightedDMTRTable()
    gCurrentHighlightedDMTRTable = gNextHighlightedDMTRTable
    MarkKeyWords(gCurrentHighlightedDMTRTable, cUserSettings.ActiveTableSearch)
  End Sub

  Public Sub UpdateCurrentHighlightedDMTRPara()
    gCurrentHighlightedDMTRPara = gNextHighlightedDMTRPara
    MarkKeyWords(gCurrentHighlightedDMTRPara, cUserSettings.ActiveParagraphSearch)
  End Sub

  ''' <summary>Marks again, in the highlighted table, the key words of the search it was found with.</summary>
  Public Sub SearchCachedDMTRTable()
    MarkKeyWords(TryCast(HighlightedDMTR, iDMTextRange), RevertTableSearchObj)
  End Sub

  Public Sub SearchCachedDMTRPara()
    MarkKeyWords(TryCast(HighlightedDMTR, iDMTextRange), RevertParaSearchObj)
  End Sub

  Public Sub RevertCurrentHighlightedDMTRPara()
    If gCurrentHighlightedDMTRPara Is Nothing Then Exit Sub
    gCurrentHighlightedDMTRPara.RevertHighlighting()
    gCurrentHighlightedDMTRPara = Nothing
  End Sub

  ''' <summary>Colours each of the search's terms found in vDMTR's text with the key-word colour.</summary>
  Private Sub MarkKeyWords(ByVal vDMTR As iDMTextRange, ByVal vSearch As cSearch)
    ReleaseKeyWordSearchCache()
    If vDMTR Is Nothing OrElse vSearch Is Nothing OrElse vSearch.Ors Is Nothing Then Exit Sub
    If vDMTR.HTMLElement Is Nothing AndAlso vDMTR.HTMLTxtRange Is Nothing Then Exit Sub
    For Each lTerm In CType(vSearch.Ors, Object())
      For Each lTR In FindAll(vDMTR, CStr(lTerm), 0)
        lTR.execCommand("ForeColor", False, dmKeywordColor)
        SearchTermTxtRangeCollection.Add(lTR)
      Next
    Next
  End Sub

  ''' <summary>Every occurrence of vTerm in vDMTR's text (vFlags: 2 whole words, 4 match case).</summary>
  Private Function FindAll(ByVal vDMTR As iDMTextRange, ByVal vTerm As String, ByVal vFlags As Integer) As Generic.List(Of IHTMLTxtRange)
    Dim lFound As New Generic.List(Of IHTMLTxtRange)
    If vTerm = "" Then Return lFound
    Dim lScope = If(vDMTR.HTMLElement IsNot Nothing, mHTML.ElementTextRange(vDMTR.HTMLElement), vDMTR.HTMLTxtRange.duplicate())
    Dim lTR = lScope.duplicate()
    Do While lTR.findText(vTerm, Len(lTR.text), vFlags)
      If lTR.compareEndPoints("EndToEnd", lScope) > 0 Then Exit Do
      lFound.Add(lTR.duplicate())
      lTR.collapse(False)
      lTR.setEndPoint("EndToEnd", lScope)
    Loop
    Return lFound
  End Function

  Public Sub ReleaseKeyWordSearchCache()
    If SearchTermTxtRangeCollection Is Nothing Then Exit Sub
    For Each lTR As IHTMLTxtRange In SearchTermTxtRangeCollection
      lTR.execCommand("ForeColor", False, "")
    Next
    SearchTermTxtRangeCollection = New Collection
  End Sub

#End Region

#Region "Search terms"

  ''' <summary>Marks every occurrence of vTerm in the page and selects the first; gives how many there are.</summary>
  Public Function SearchTerms(ByVal vTerm As String, Optional ByVal vWholewordonly As Boolean = False, Optional ByVal vMatchCase As Boolean = False) As Integer
    ResetSearchTermTxtRangeCollection()
    If gHTMLDoc Is Nothing OrElse gHTMLDoc.body Is Nothing Then Return 0
    For Each lTR In FindAll(mHTML.NewDMTextRange(gDMBHO, , gHTMLDoc.body), vTerm, If(vWholewordonly, 2, 0) Or If(vMatchCase, 4, 0))
      lTR.execCommand("BackColor", False, dmSearchTermHighlightColor)
      SearchTermTxtRangeCollection.Add(lTR)
    Next
    gTermTotalCount = SearchTermTxtRangeCollection.Count
    If gTermTotalCount > 0 Then
      gTermCurrentPos = 1
      CType(SearchTermTxtRangeCollection(1), IHTMLTxtRange).execCommand("BackColor", False, dmSearchTermSelectColor)
    End If
    Return gTermTotalCount
  End Function

  ''' <summary>Selects the search term found vStep places on (round the page); gives its number from 1, 0 with none.</summary>
  Public Function StepSearchTerm(ByVal vStep As Integer) As Integer
    If gTermTotalCount = 0 Then Return 0
    CType(SearchTermTxtRangeCollection(gTermCurrentPos), IHTMLTxtRange).execCommand("BackColor", False, dmSearchTermHighlightColor)
    gTermCurrentPos = ((gTermCurrentPos - 1 + vStep) Mod gTermTotalCount + gTermTotalCount) Mod gTermTotalCount + 1
    CType(SearchTermTxtRangeCollection(gTermCurrentPos), IHTMLTxtRange).execCommand("BackColor", False, dmSearchTermSelectColor)
    Return gTermCurrentPos
  End Function

  Public Sub ResetSearchTermTxtRangeCollection()
    If SearchTermTxtRangeCollection IsNot Nothing Then
      For Each lTR As IHTMLTxtRange In SearchTermTxtRangeCollection
        lTR.execCommand("BackColor", False, dmHTMLColorNone)
      Next
    End If
    SearchTermTxtRangeCollection = New Collection
    gTermTotalCount = 0
    gTermCurrentPos = 0
  End Sub

#End Region

#Region "Cached markup"

  ''' <summary>Keeps the page's markup, marks included, once something changed.</summary>
  Public Sub SaveMarkup()
    If Not Dirty OrElse gHTMLDoc Is Nothing Then Exit Sub
    CacheHTML = CStr(CObj(gHTMLDoc).documentElement.outerHTML)
    Dirty = False
  End Sub

  ''' <summary>Takes the cached page out of a link's location markup (its Doc's Data); "" when it holds none.</summary>
  Public Sub SplitCacheFromXML(ByVal vXML As String, ByVal vLocationMarkup As String, ByVal vReserved1 As String, ByVal vReserved2 As String)
    CacheHTML = ""
    If vLocationMarkup = "" Then Exit Sub
    Try
      Dim lData = System.Xml.Linq.XElement.Parse(vLocationMarkup).DescendantsAndSelf(gcDoc).Elements(gcData).FirstOrDefault()
      If lData IsNot Nothing Then CacheHTML = lData.Value
    Catch ex As System.Xml.XmlException
      EvtaTra.Utilities.Logger.LogWarning("The link's location markup is not XML", ex, 3)
    End Try
  End Sub

  ''' <summary>
  ''' Whether the page is the document the definition describes: its text is as long as the
  ''' definition says (rMatchCRC tells the same).
  ''' </summary>
  Public Function ContentsMatchDefn(ByVal vDocDefn As DMLinkLibB.iDocDefn, ByRef rMatchCRC As Boolean) As Boolean
    rMatchCRC = False
    If gHTMLDoc Is Nothing OrElse gHTMLDoc.body Is Nothing Then Return False
    Dim lDocSize As Integer
    oDMLinkLib.iLocation.HTMLDocInfo(gHTMLDoc, , lDocSize)
    rMatchCRC = lDocSize = vDocDefn.DocSize
    Return rMatchCRC
  End Function

#End Region
End Class
