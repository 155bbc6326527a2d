Imports mshtml
Imports DMLinkLibB

''' <summary>
''' Finding things in a page: the element of a kind that holds another, the tables, paragraphs and
''' cells before and after one (by document order), the numbers in its text, and the steps that
''' find an element again.
''' </summary>
Partial Public Module mHTML

    ''' <summary>Whether an element's tag is one of the kind.</summary>
    Private Function IsRelevant(ByVal vTagName As String, ByVal vTags As dmRelevantHTMLTags) As Boolean
        Dim lText = vTagName = dmHTMLTagParagraph OrElse vTagName = dmHTMLTagDiv OrElse vTagName = dmHTMLTagPre
        Dim lTable = vTagName = dmHTMLTagTable OrElse vTagName = dmHTMLTagTableRow OrElse vTagName = dmHTMLTagTableCell OrElse vTagName = "TH"
        Select Case vTags
            Case dmRelevantHTMLTags.dmAny : Return True
            Case dmRelevantHTMLTags.dmMinor : Return Not (lText OrElse lTable OrElse vTagName = dmHTMLTagBody)
            Case dmRelevantHTMLTags.dmTextRelated : Return lText
            Case dmRelevantHTMLTags.dmTableRelated : Return lTable
            Case dmRelevantHTMLTags.dmTextOrTableRelated : Return lText OrElse lTable
            Case dmRelevantHTMLTags.dmBodyOnly : Return vTagName = dmHTMLTagBody
            Case dmRelevantHTMLTags.dmParagraphsOnly : Return lText
            Case dmRelevantHTMLTags.dmTablesOnly : Return vTagName = dmHTMLTagTable
            Case dmRelevantHTMLTags.dmTableRowsOnly : Return vTagName = dmHTMLTagTableRow
            Case dmRelevantHTMLTags.dmTableCellsOnly : Return vTagName = dmHTMLTagTableCell OrElse vTagName = "TH"
            Case dmRelevantHTMLTags.dmCommentsOnly : Return vTagName = "!"
        End Select
        Return False
    End Function

    ''' <summary>
    ''' vElement or the nearest element around it of the kind (and of tag vTagName when given);
    ''' the search stops at vStopAt or the body.
    ''' </summary>
    Public Function RelevantElement(ByVal vElement As Object, ByVal vTags As dmRelevantHTMLTags, Optional ByVal vTagName As String = "", Optional ByVal vStopAt As Object = Nothing) As IHTMLElement
        Dim lElement = TryCast(vElement, IHTMLElement)
        Do While lElement IsNot Nothing
            Dim lTag = UCase(lElement.tagName)
            If IsRelevant(lTag, vTags) AndAlso (vTagName = "" OrElse lTag = UCase(vTagName)) Then Return lElement
            If lTag = dmHTMLTagBody OrElse (vStopAt IsNot Nothing AndAlso lElement Is vStopAt) Then Exit Do
            lElement = lElement.parentElement
        Loop
        Return Nothing
    End Function

    ''' <summary>The elements of vChildren of the kind (and of tag vTagName when given), in order, from 1.</summary>
    Public Function RelevantElements(ByVal vChildren As Object, ByVal vTags As dmRelevantHTMLTags, Optional ByVal vParent As IHTMLElement = Nothing, Optional ByVal vTagName As String = "", Optional ByVal vIdx As Integer = 0) As Collection
        Dim lResult As New Collection
        If vChildren Is Nothing Then Return lResult
        For Each lChild As IHTMLElement In CType(vChildren, IHTMLElementCollection)
            Dim lTag = UCase(lChild.tagName)
            If IsRelevant(lTag, vTags) AndAlso (vTagName = "" OrElse lTag = UCase(vTagName)) Then lResult.Add(lChild)
        Next
        Return lResult
    End Function

    ''' <summary>
    ''' A DM text range: over vTR, or over the element vElement (vBeg and vLen given: over vLen
    ''' characters of its text from vBeg).
    ''' </summary>
    Public Function NewDMTextRange(ByVal vBHO As iDMBHO, Optional ByVal vTR As IHTMLTxtRange = Nothing, Optional ByVal vElement As Object = Nothing, Optional ByVal vBeg As Integer = -1, Optional ByVal vLen As Integer = -1) As iDMTextRange
        If vTR Is Nothing AndAlso vElement Is Nothing Then Return Nothing
        Dim lDMTR As New iDMTextRange
        If vElement IsNot Nothing AndAlso vBeg >= 0 Then
            Dim lTR = ElementTextRange(CType(vElement, IHTMLElement))
            lTR.collapse(True)
            lTR.moveEnd("character", vBeg + vLen)
            lTR.moveStart("character", vBeg)
            lDMTR.Init(vBHO, lTR, Nothing)
        Else
            lDMTR.Init(vBHO, vTR, If(vTR Is Nothing, vElement, Nothing))
        End If
        Return lDMTR
    End Function

    ''' <summary>A text range over the text of vElement.</summary>
    Friend Function ElementTextRange(ByVal vElement As IHTMLElement) As IHTMLTxtRange
        Dim lTR = CType(CType(vElement.document, HTMLDocument).body, IHTMLBodyElement).createTextRange()
        lTR.moveToElementText(vElement)
        Return lTR
    End Function

    ''' <summary>Collapses the range onto the text at a point of the window.</summary>
    Public Sub MoveToTextRangePoint(ByVal vTR As IHTMLTxtRange, ByVal vX As Integer, ByVal vY As Integer)
        CObj(vTR).moveToPoint(vX, vY)
    End Sub

    Private ReadOnly gcUnitWords As String() = {"million", "billion", "thousand", "mm", "cm", "km", "kg", "ft", "bn", "m"}

    ''' <summary>
    ''' The position (from 1) of the first character of vText that is not part of the number it
    ''' starts with; Len + 1 when all of it is. Without vIgnoreUnit a "%" or a unit word after the
    ''' number ("12 mm", "5 million") belongs to it.
    ''' </summary>
    Public Function FirstNonNumericPos(ByVal vText As String, ByVal vBHO As iDMBHO, ByVal vIgnoreUnit As Boolean) As Integer
        Dim lPos = 1
        Do While lPos <= Len(vText)
            Dim lChar = Mid(vText, lPos, 1)
            If Not (Char.IsDigit(lChar, 0) OrElse lChar = "," OrElse lChar = "." OrElse (lPos = 1 AndAlso (lChar = "$" OrElse lChar = "-" OrElse lChar = "("))) Then Exit Do
            lPos += 1
        Loop
        ' A trailing "," or "." ends a sentence rather than the number.
        Do While lPos > 1 AndAlso (Mid(vText, lPos - 1, 1) = "," OrElse Mid(vText, lPos - 1, 1) = ".")
            lPos -= 1
        Loop
        If vIgnoreUnit OrElse lPos > Len(vText) Then Return lPos
        If Mid(vText, lPos, 1) = "%" OrElse Mid(vText, lPos, 1) = ")" Then Return lPos + 1
        Dim lRest = Mid(vText, lPos)
        For Each lUnit In gcUnitWords
            Dim lMatch = System.Text.RegularExpressions.Regex.Match(lRest, "^ ?" & lUnit & "\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If lMatch.Success Then Return lPos + lMatch.Length
        Next
        Return lPos
    End Function

    ''' <summary>
    ''' The position (from 1) where the first number of vText starts (with vReverse: the last one);
    ''' 0 when it holds no digit.
    ''' </summary>
    Public Function FirstNumericPosWithReverseParam(ByVal vText As String, ByVal vReverse As Boolean) As Integer
        If Not vReverse Then
            For lPos = 1 To Len(vText)
                If Char.IsDigit(vText, lPos - 1) Then Return lPos
            Next
            Return 0
        End If
        Dim lLast = 0
        For lPos = Len(vText) To 1 Step -1
            If Char.IsDigit(vText, lPos - 1) Then lLast = lPos : Exit For
        Next
        If lLast = 0 Then Return 0
        Do While lLast > 1 AndAlso (Char.IsDigit(vText, lLast - 2) OrElse ((Mid(vText, lLast - 1, 1) = "," OrElse Mid(vText, lLast - 1, 1) = ".") AndAlso lLast > 2 AndAlso Char.IsDigit(vText, lLast - 3)))
            lLast -= 1
        Loop
        Return lLast
    End Function

    ''' <summary>The next number after vTR (before it with vReverse), as FindNumericValue takes it; Nothing when there is none.</summary>
    Public Function NextNumericValue(ByVal vTR As IHTMLTxtRange, ByVal vBHO As iDMBHO, ByVal vReverse As Boolean, ByVal vCurrencyOnly As Boolean, ByVal vIgnoreUnit As Boolean, ByVal vLimitInSameParagraphOrTable As Boolean) As iDMTextRange
        If vTR Is Nothing Then Return Nothing
        Dim lTR = vTR.duplicate()
        Dim lDMTR = NewDMTextRange(vBHO, lTR)
        lDMTR.SelectNextTextRange(lTR, vReverse)
        lDMTR.HTMLTxtRange = lTR
        If lDMTR.FindNumericValue(vReverse, vCurrencyOnly, vIgnoreUnit, vLimitInSameParagraphOrTable) Then Return lDMTR
        Return Nothing
    End Function

    ''' <summary>The first number in vElement's text (the last with vReverse).</summary>
    Public Function FirstNumericValue(ByVal vElement As IHTMLElement, ByVal vBHO As iDMBHO, ByVal vReverse As Boolean) As iDMTextRange
        If vElement Is Nothing Then Return Nothing
        Dim lDMTR = NewDMTextRange(vBHO, ElementTextRange(vElement))
        If lDMTR.FindNumericValue(vReverse, False, False, False) Then Return lDMTR
        Return Nothing
    End Function

#Region "Tables and paragraphs in document order"

    ''' <summary>The elements of the page under vRoot, in document order.</summary>
    Private Sub CollectElements(ByVal vRoot As IHTMLElement, ByVal vTags As dmRelevantHTMLTags, ByVal rList As Generic.List(Of IHTMLElement))
        If vRoot.children Is Nothing Then Exit Sub
        For Each lChild As IHTMLElement In CType(vRoot.children, IHTMLElementCollection)
            If IsRelevant(UCase(lChild.tagName), vTags) Then rList.Add(lChild)
            CollectElements(lChild, vTags, rList)
        Next
    End Sub

    Private Function PageElements(ByVal vBHO As iDMBHO, ByVal vTags As dmRelevantHTMLTags) As Generic.List(Of IHTMLElement)
        Dim lList As New Generic.List(Of IHTMLElement)
        If vBHO.ActiveDMHTMLPage Is Nothing OrElse vBHO.ActiveDMHTMLPage.HTMLDoc Is Nothing Then Return lList
        Dim lBody = vBHO.ActiveDMHTMLPage.HTMLDoc.body
        If lBody IsNot Nothing Then CollectElements(lBody, vTags, lList)
        Return lList
    End Function

    ''' <summary>Whether a table or paragraph holds one of the search's terms and none of its excluded ones.</summary>
    Private Function MatchesSearch(ByVal vElement As IHTMLElement, ByVal vSearch As cSearch) As Boolean
        If vSearch Is Nothing OrElse vSearch.Ors Is Nothing Then Return True
        Dim lText = LCase(vElement.innerText)
        If vSearch.Nevers IsNot Nothing Then
            For Each lNever In CType(vSearch.Nevers, Object())
                If CStr(lNever) <> "" AndAlso lText.Contains(LCase(CStr(lNever))) Then Return False
            Next
        End If
        For Each lOr In CType(vSearch.Ors, Object())
            If CStr(lOr) <> "" AndAlso lText.Contains(LCase(CStr(lOr))) Then Return True
        Next
        Return False
    End Function

    ''' <summary>The element of the list after (vStep 1) or before (-1) vFrom that holds text and, unless vAll, matches the search.</summary>
    Private Function StepElement(ByVal vList As Generic.List(Of IHTMLElement), ByVal vFrom As IHTMLElement, ByVal vStep As Integer, ByVal vAll As Boolean, ByVal vSearch As cSearch) As IHTMLElement
        Dim lIdx = If(vFrom Is Nothing, If(vStep > 0, -1, vList.Count), vList.IndexOf(vFrom))
        lIdx += vStep
        Do While lIdx >= 0 AndAlso lIdx < vList.Count
            Dim lElement = vList(lIdx)
            If Trim(lElement.innerText) <> "" AndAlso (vAll OrElse MatchesSearch(lElement, vSearch)) Then Return lElement
            lIdx += vStep
        Loop
        Return Nothing
    End Function

    Private Function StepTable(ByVal vTable As IHTMLTable, ByVal vStep As Integer, ByVal vAll As Boolean, ByVal vBHO As iDMBHO, ByVal vSearch As cSearch) As IHTMLTable
        Dim lTable = TryCast(StepElement(PageElements(vBHO, dmRelevantHTMLTags.dmTablesOnly), TryCast(vTable, IHTMLElement), vStep, vAll, vSearch), IHTMLTable)
        If lTable IsNot Nothing Then vBHO.ActiveDMHTMLPage.NextHighlightedDMTRTable = NewDMTextRange(vBHO, , lTable)
        Return lTable
    End Function

    ''' <summary>The next table after vTable (only those the search marks, unless vAll); it becomes the page's next highlight.</summary>
    Public Function NextTable(ByVal vTable As IHTMLTable, ByVal vAll As Boolean, ByVal vBHO As iDMBHO, Optional ByVal vSearch As cSearch = Nothing) As IHTMLTable
        Return StepTable(vTable, 1, vAll, vBHO, vSearch)
    End Function

    Public Function PrevTable(ByVal vTable As IHTMLTable, ByVal vAll As Boolean, ByVal vBHO As iDMBHO, Optional ByVal vSearch As cSearch = Nothing) As IHTMLTable
        Return StepTable(vTable, -1, vAll, vBHO, vSearch)
    End Function

    ''' <summary>
    ''' The page's first table (with vImportantOnly, the first the search marks); rResult is 1 when
    ''' the page has no document to search.
    ''' </summary>
    Public Function FirstTable(ByVal vImportantOnly As Boolean, ByVal vKeepSearching As Boolean, ByVal vBHO As iDMBHO, ByRef rResult As Integer, Optional ByVal vSearch As cSearch = Nothing) As IHTMLTable
        rResult = If(vBHO.ActiveDMHTMLPage Is Nothing OrElse vBHO.ActiveDMHTMLPage.HTMLDoc Is Nothing, 1, 0)
        If rResult = 1 Then Return Nothing
        Dim lTable = StepTable(Nothing, 1, Not vImportantOnly, vBHO, vSearch)
        If lTable Is Nothing AndAlso vImportantOnly AndAlso vKeepSearching Then lTable = StepTable(Nothing, 1, True, vBHO, vSearch)
        Return lTable
    End Function

    Private Function StepParagraph(ByVal vParagraph As IHTMLElement, ByVal vStep As Integer, ByVal vAll As Boolean, ByVal vBHO As iDMBHO) As IHTMLElement
        Dim lParagraph = StepElement(PageElements(vBHO, dmRelevantHTMLTags.dmParagraphsOnly), vParagraph, vStep, vAll, cUserSettings.ActiveParagraphSearch)
        If lParagraph IsNot Nothing Then vBHO.ActiveDMHTMLPage.NextHighlightedDMTRPara = NewDMTextRange(vBHO, , lParagraph)
        Return lParagraph
    End Function

    ''' <summary>The next paragraph after vParagraph (only those the paragraph search marks, unless vAll); it becomes the page's next highlight.</summary>
    Public Function NextParagraph(ByVal vParagraph As IHTMLElement, ByVal vAll As Boolean, ByVal vBHO As iDMBHO) As IHTMLElement
        Return StepParagraph(vParagraph, 1, vAll, vBHO)
    End Function

    Public Function PrevParagraph(ByVal vParagraph As IHTMLElement, ByVal vAll As Boolean, ByVal vBHO As iDMBHO) As IHTMLElement
        Return StepParagraph(vParagraph, -1, vAll, vBHO)
    End Function

#End Region

#Region "Cells"

    ''' <summary>The cell's text as a range (vTrim: without the spaces around it).</summary>
    Public Function CellContents(ByVal vBHO As iDMBHO, ByVal vCell As IHTMLTableCell, ByVal vTrim As Boolean) As iDMTextRange
        If vCell Is Nothing Then Return Nothing
        Dim lDMTR = NewDMTextRange(vBHO, ElementTextRange(CType(vCell, IHTMLElement)))
        If vTrim Then lDMTR.TrimSpaces()
        Return lDMTR
    End Function

    ''' <summary>The cell of vRow (else of vTable's first row) that comes first (with vNonEmpty: the first holding text).</summary>
    Public Function FirstCell(ByVal vTable As IHTMLTable, ByVal vRow As IHTMLTableRow, ByVal vNonEmpty As Boolean) As IHTMLTableCell
        If vRow Is Nothing AndAlso vTable IsNot Nothing AndAlso vTable.rows.length > 0 Then vRow = CType(vTable.rows.item(0), IHTMLTableRow)
        If vRow Is Nothing Then Return Nothing
        For Each lCell As IHTMLElement In vRow.cells
            If Not vNonEmpty OrElse Trim(lCell.innerText) <> "" Then Return CType(lCell, IHTMLTableCell)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The cell next to vCell by rows and columns (vCtrl: the last one that way), with its text in
    ''' rDMTR; Nothing at the table's edge.
    ''' </summary>
    Private Function NeighbourCell(ByVal vCell As IHTMLTableCell, ByVal vBHO As iDMBHO, ByVal vCtrl As Boolean, ByRef rDMTR As iDMTextRange, ByVal vRowStep As Integer, ByVal vColStep As Integer) As IHTMLTableCell
        rDMTR = Nothing
        If vCell Is Nothing Then Return Nothing
        Dim lRow = CType(RelevantElement(vCell, dmRelevantHTMLTags.dmTableRowsOnly), IHTMLTableRow)
        Dim lTable = CType(RelevantElement(lRow, dmRelevantHTMLTags.dmTablesOnly), IHTMLTable)
        Dim lRowIdx = lRow.rowIndex, lColIdx = vCell.cellIndex
        Dim lFound As IHTMLTableCell = Nothing
        Do
            lRowIdx += vRowStep : lColIdx += vColStep
            If lRowIdx < 0 OrElse lRowIdx >= lTable.rows.length Then Exit Do
            Dim lCells = CType(lTable.rows.item(lRowIdx), IHTMLTableRow).cells
            If lColIdx < 0 OrElse lColIdx >= lCells.length Then Exit Do
            lFound = CType(lCells.item(lColIdx), IHTMLTableCell)
        Loop While vCtrl
        If lFound IsNot Nothing Then rDMTR = CellContents(vBHO, lFound, True)
        Return lFound
    End Function

    Public Function CellUp(ByVal vCell As IHTMLTableCell, ByVal vBHO As iDMBHO, ByVal vCtrl As Boolean, ByRef rDMTR As iDMTextRange) As IHTMLTableCell
        Return NeighbourCell(vCell, vBHO, vCtrl, rDMTR, -1, 0)
    End Function

    Public Function CellDown(ByVal vCell As IHTMLTableCell, ByVal vBHO As iDMBHO, ByVal vCtrl As Boolean, ByRef rDMTR As iDMTextRange) As IHTMLTableCell
        Return NeighbourCell(vCell, vBHO, vCtrl, rDMTR, 1, 0)
    End Function

    Public Function CellLeft(ByVal vCell As IHTMLTableCell, ByVal vBHO As iDMBHO, ByVal vCtrl As Boolean, ByRef rDMTR As iDMTextRange) As IHTMLTableCell
        Return NeighbourCell(vCell, vBHO, vCtrl, rDMTR, 0, -1)
    End Function

    Public Function CellRight(ByVal vCell As IHTMLTableCell, ByVal vBHO As iDMBHO, ByVal vCtrl As Boolean, ByRef rDMTR As iDMTextRange) As IHTMLTableCell
        Return NeighbourCell(vCell, vBHO, vCtrl, rDMTR, 0, 1)
    End Function

#End Region

    ''' <summary>
    ''' A step that finds vElement again from its parent (handed back in rParent): its tag and its
    ''' place (from 1) among the parent's children of that tag.
    ''' </summary>
    Public Function BuildStepForElementByTagIdx(ByVal vElement As IHTMLElement, ByRef rParent As IHTMLElement) As iStep
        If vElement Is Nothing Then Return Nothing
        rParent = vElement.parentElement
        If rParent Is Nothing Then Return Nothing
        Dim lSiblings = RelevantElements(rParent.children, dmRelevantHTMLTags.dmAny, rParent, vElement.tagName)
        Dim lIdx = 0
        For lPos = 1 To lSiblings.Count
            If lSiblings(lPos) Is vElement Then lIdx = lPos : Exit For
        Next
        If lIdx = 0 Then Return Nothing
        Dim lStep As New iStep With {.StepMethod = iLinkLibConst.dmStepMethod.dmElementByTagIdx}
        lStep.Dimensions.Add(New iDimension With {.Name = "Tag", .Value = vElement.tagName}, "Tag")
        lStep.Dimensions.Add(New iDimension With {.Name = "Idx", .Value = lIdx}, "Idx")
        Return lStep
    End Function
End Module
