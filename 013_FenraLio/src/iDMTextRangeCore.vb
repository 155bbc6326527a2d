Imports mshtml
Imports EvtaTra.Utilities

''' <summary>
''' What a DM text range stands on: either a text range of the page (its tag is "DMTextRange") or a
''' whole element (table, row, cell, paragraph); where it sits in the page, its colour, and the
''' cell-range members that DMLinkLibB's tables call.
''' </summary>
Partial Public Class iDMTextRange

    Private gHTMLElement As Object
    Private gBackColor As String = ""

    ''' <summary>Called by mHTML.NewDMTextRange only.</summary>
    Friend Sub Init(ByVal vBHO As iDMBHO, ByVal vTR As IHTMLTxtRange, ByVal vElement As Object)
        gDMBHO = vBHO
        gHTMLTxtRange = vTR
        gHTMLElement = vElement
    End Sub

    Public Property HTMLTxtRange() As IHTMLTxtRange
        Get
            Return gHTMLTxtRange
        End Get
        Set(ByVal vTR As IHTMLTxtRange)
            gHTMLTxtRange = vTR
        End Set
    End Property

    ''' <summary>The element the range stands for, or Nothing for a text range.</summary>
    Public ReadOnly Property HTMLElement() As IHTMLElement
        Get
            Return TryCast(gHTMLElement, IHTMLElement)
        End Get
    End Property

    ''' <summary>The element that holds the whole range.</summary>
    Private Function HolderElement() As IHTMLElement
        If gHTMLElement IsNot Nothing Then Return TryCast(gHTMLElement, IHTMLElement)
        If gHTMLTxtRange Is Nothing Then Return Nothing
        Return gHTMLTxtRange.parentElement()
    End Function

    Public ReadOnly Property TagName() As String Implements ITextRange.TagName
        Get
            If gHTMLElement Is Nothing Then Return mHTML.dmHTMLTagDMTextRange
            Return CType(gHTMLElement, IHTMLElement).tagName
        End Get
    End Property

    Public ReadOnly Property InnerText() As String Implements ITextRange.InnerText
        Get
            If gHTMLElement IsNot Nothing Then Return CType(gHTMLElement, IHTMLElement).innerText
            If gHTMLTxtRange Is Nothing Then Return ""
            Return gHTMLTxtRange.text
        End Get
    End Property

    ''' <summary>
    ''' The background colour: an element's style, or for a text range the colour given by the
    ''' BackColor command (the page keeps no other record of it).
    ''' </summary>
    Public Property BackColor() As String
        Get
            If gHTMLElement IsNot Nothing Then Return CStr(CObj(gHTMLElement).style.backgroundColor)
            Return gBackColor
        End Get
        Set(ByVal vColor As String)
            If gHTMLElement IsNot Nothing Then
                CObj(gHTMLElement).style.backgroundColor = vColor
            ElseIf gHTMLTxtRange IsNot Nothing Then
                gHTMLTxtRange.execCommand("BackColor", False, If(vColor = "", mHTML.dmHTMLColorNone, vColor))
            End If
            gBackColor = vColor
        End Set
    End Property

    Public ReadOnly Property Document() As HTMLDocument
        Get
            Dim lHolder = HolderElement()
            If lHolder Is Nothing Then Return Nothing
            Return TryCast(lHolder.document, HTMLDocument)
        End Get
    End Property

    Public Function ParagraphElement() As IHTMLElement
        Return mHTML.RelevantElement(HolderElement(), mHTML.dmRelevantHTMLTags.dmParagraphsOnly)
    End Function

    Public Function CellElement() As IHTMLTableCell
        Return TryCast(mHTML.RelevantElement(HolderElement(), mHTML.dmRelevantHTMLTags.dmTableCellsOnly), IHTMLTableCell)
    End Function

    Public Function RowElement() As IHTMLTableRow
        Return TryCast(mHTML.RelevantElement(HolderElement(), mHTML.dmRelevantHTMLTags.dmTableRowsOnly), IHTMLTableRow)
    End Function

    Public Function TableElement() As IHTMLTable Implements ITextRange.TableElement
        Return TryCast(mHTML.RelevantElement(HolderElement(), mHTML.dmRelevantHTMLTags.dmTablesOnly), IHTMLTable)
    End Function

    ''' <summary>The table the range is in (for its position on the page), or Nothing.</summary>
    Public ReadOnly Property TableParent() As Object
        Get
            Return TableElement()
        End Get
    End Property

    ''' <summary>The nearest parent that scrolls (its content is taller than it is); else the body.</summary>
    Public Function FirstScrollableParent() As IHTMLElement2
        Dim lElement = HolderElement()
        Do While lElement IsNot Nothing
            Dim lElement2 = TryCast(lElement, IHTMLElement2)
            If lElement.tagName = mHTML.dmHTMLTagBody OrElse (lElement2 IsNot Nothing AndAlso lElement2.scrollHeight > lElement2.clientHeight) Then Return lElement2
            lElement = lElement.parentElement
        Loop
        Return Nothing
    End Function

    Public Sub SetTableBorder(ByVal vTable As IHTMLTable, ByVal vWidth As String, ByVal vColor As String)
        vTable.border = vWidth
        vTable.borderColor = vColor
    End Sub

    ''' <summary>Marks the range's table with the highlight border; its own border is kept for the revert.</summary>
    Public Sub HighlightTableStructure()
        Dim lTable As IHTMLTable = Nothing
        If Not TableSavedBorderSettings Then
            TableSavedBorderSettings = GetTableBorder(lTable, TableOriginalBorderWidth, TableOriginalBorderColor)
        Else
            lTable = TableElement()
        End If
        If lTable Is Nothing OrElse Not gDMBHO.DMUserSettings.BorderHighlightEnabled Then Exit Sub
        SetTableBorder(lTable, gDMBHO.DMUserSettings.BorderHighlightWidth, gDMBHO.DMUserSettings.BorderHighlightColor)
    End Sub

    ''' <summary>
    ''' Scrolls the range's scrollable parent so the range stands vPos fifths down; vOption says
    ''' whether a range already in view is scrolled.
    ''' </summary>
    Public Sub DMScrollIntoView2(ByVal vOption As mHTML.dmSrollIntoViewOption, ByVal vPos As mHTML.dmScrollIntoViewPos)
        If vOption = mHTML.dmSrollIntoViewOption.dmScrollNever Then Exit Sub
        Dim lFS = FirstScrollableParent()
        If lFS Is Nothing Then Exit Sub
        Dim lTop = Me.Top
        Dim lInView = lTop >= lFS.scrollTop AndAlso lTop < lFS.scrollTop + lFS.clientHeight
        If vOption <> mHTML.dmSrollIntoViewOption.dmScrollAlways AndAlso lInView Then Exit Sub
        lFS.scrollTop = Math.Max(0, lTop - lFS.clientHeight * CInt(vPos) \ 5)
    End Sub

    ''' <summary>Widens a point in the text to the number there (with its unit); False when there is none.</summary>
    Public Function MoveToNumericValue() As Boolean
        If gHTMLTxtRange Is Nothing Then Return False
        gHTMLTxtRange.expand("word")
        Return FindNumericValue(False, False, False, False)
    End Function

    Public Overloads Function IsEqual(ByVal vDMTR As iDMTextRange) As Boolean
        If vDMTR Is Nothing Then Return False
        If gHTMLElement IsNot Nothing OrElse vDMTR.gHTMLElement IsNot Nothing Then Return gHTMLElement Is vDMTR.gHTMLElement
        If gHTMLTxtRange Is Nothing OrElse vDMTR.HTMLTxtRange Is Nothing Then Return False
        Return gHTMLTxtRange.isEqual(vDMTR.HTMLTxtRange)
    End Function

    ''' <summary>The two share at least one character (an element, when it holds the other's text).</summary>
    Public Overloads Function Overlaps(ByVal vDMTR As iDMTextRange) As Boolean
        If vDMTR Is Nothing Then Return False
        Dim lMine = RangeOf(Me), lTheirs = RangeOf(vDMTR)
        If lMine Is Nothing OrElse lTheirs Is Nothing Then Return False
        Return lMine.compareEndPoints("StartToEnd", lTheirs) < 0 AndAlso lMine.compareEndPoints("EndToStart", lTheirs) > 0
    End Function

    Private Shared Function RangeOf(ByVal vDMTR As iDMTextRange) As IHTMLTxtRange
        If vDMTR.gHTMLTxtRange IsNot Nothing Then Return vDMTR.gHTMLTxtRange
        Dim lElement = vDMTR.HTMLElement
        If lElement Is Nothing Then Return Nothing
        Dim lRange = CType(CType(lElement.document, HTMLDocument).body, IHTMLBodyElement).createTextRange()
        lRange.moveToElementText(lElement)
        Return lRange
    End Function

    ''' <summary>
    ''' The words before the range (wordLength of them), or for a table cell its table, column and
    ''' row headers.
    ''' </summary>
    Public Function GetContext(Optional wordLength As Integer = 5) As String Implements ITextRange.GetContext
        If CellElement() IsNot Nothing Then Return GetTableCellContext()
        Dim lRange = RangeOf(Me)
        If lRange Is Nothing Then Return ""
        lRange = lRange.duplicate()
        lRange.collapse(True)
        lRange.moveStart("word", -wordLength)
        Return Trim(lRange.text)
    End Function

    ''' <summary>
    ''' A step that finds the range again: its start and length in the text of the element that
    ''' holds it (a cell with vIsTableCell), which is handed back in rParentElement.
    ''' </summary>
    Public Function BuildStepByCharPos(Optional ByRef rParentElement As IHTMLElement = Nothing, Optional vIsTableCell As Boolean = False) As DMLinkLibB.iStep Implements ITextRange.BuildStepByCharPos
        If gHTMLTxtRange Is Nothing Then Return Nothing
        rParentElement = If(vIsTableCell, TryCast(CellElement(), IHTMLElement), gHTMLTxtRange.parentElement())
        If rParentElement Is Nothing Then Return Nothing
        Dim lStart = CType(CType(rParentElement.document, HTMLDocument).body, IHTMLBodyElement).createTextRange()
        lStart.moveToElementText(rParentElement)
        lStart.setEndPoint("EndToStart", gHTMLTxtRange)
        Dim lStep As New DMLinkLibB.iStep With {.StepMethod = DMLinkLibB.iLinkLibConst.dmStepMethod.dmTxtRangeByCharPos}
        lStep.Dimensions.Add(New DMLinkLibB.iDimension With {.Name = "Beg", .Value = Len(lStart.text)}, "Beg")
        lStep.Dimensions.Add(New DMLinkLibB.iDimension With {.Name = "Len", .Value = Len(gHTMLTxtRange.text)}, "Len")
        Return lStep
    End Function

    Private Sub ResetOrgTxtRangePropertyCache()
        OrgFontColorCollection = New Collection
        OrgBoldCollection = New Collection
        OrgUnderlineCollection = New Collection
        OrgSearchTermBackColor = ""
    End Sub

    ''' <summary>
    ''' "(1,234)" as "-1,234", with rOrgTextLength the length of the text given; "" when the text
    ''' between the parentheses is not a number.
    ''' </summary>
    Private Function NumericStringWithParenthesis(ByVal vText As String, ByRef rOrgTextLength As Integer) As String
        rOrgTextLength = Len(vText)
        Dim lText = Trim(vText)
        If Not (lText.StartsWith("(") AndAlso lText.EndsWith(")")) Then Return ""
        Dim lInner = Trim(Mid(lText, 2, Len(lText) - 2))
        If lInner = "" OrElse Not IsNumeric(lInner) Then Return ""
        Return "-" & lInner
    End Function

#Region "IDMTableCellTextRange"

    Public Function MoveEndChar(Optional vCount As Integer = 1) As Integer Implements DMLinkLibB.IDMTableCellTextRange.MoveEndChar
        If gHTMLTxtRange Is Nothing Then Return 0
        Return gHTMLTxtRange.moveEnd("character", vCount)
    End Function

    Public Function MoveStartChar(Optional vCount As Integer = 1) As Integer Implements DMLinkLibB.IDMTableCellTextRange.MoveStartChar
        If gHTMLTxtRange Is Nothing Then Return 0
        Return gHTMLTxtRange.moveStart("character", vCount)
    End Function

    Public ReadOnly Property Text() As String Implements DMLinkLibB.IDMTableCellTextRange.Text
        Get
            Return InnerText
        End Get
    End Property

    Public ReadOnly Property Firstchar() As String Implements DMLinkLibB.IDMTableCellTextRange.Firstchar
        Get
            Return Left(InnerText, 1)
        End Get
    End Property

    Public ReadOnly Property LastChar() As String Implements DMLinkLibB.IDMTableCellTextRange.LastChar
        Get
            Return Right(InnerText, 1)
        End Get
    End Property

    ''' <summary>Only text that the page still holds can be linked.</summary>
    Public ReadOnly Property CanLinkToSource() As Boolean Implements DMLinkLibB.IDMTableCellTextRange.CanLinkToSource
        Get
            Return gHTMLTxtRange IsNot Nothing OrElse gHTMLElement IsNot Nothing
        End Get
    End Property

    Public Property ParentCell() As DMLinkLibB.iDMTableCell Implements DMLinkLibB.IDMTableCellTextRange.ParentCell
        Get
            Return gParentCell
        End Get
        Set(ByVal vCell As DMLinkLibB.iDMTableCell)
            gParentCell = vCell
        End Set
    End Property

    ''' <summary>
    ''' Takes a trailing footnote mark ("*", "†", a bracketed number) off the range's end and
    ''' gives it back; the range then holds the value alone.
    ''' </summary>
    Public Function TrimRangeScripts() As DMLinkLibB.TextRangeScriptInfo Implements DMLinkLibB.IDMTableCellTextRange.TrimRangeScripts
        Dim lText = RTrim(InnerText)
        Dim lMatch = System.Text.RegularExpressions.Regex.Match(lText, "(\*+|†+|\[\d+\]|\(\w\))$")
        If Not lMatch.Success OrElse lMatch.Index = 0 Then Return New DMLinkLibB.TextRangeScriptInfo("", "")
        MoveEndChar(-(Len(InnerText) - lMatch.Index))
        Return New DMLinkLibB.TextRangeScriptInfo("", lMatch.Value)
    End Function

    Public Sub TrimSpaces() Implements DMLinkLibB.IDMTableCellTextRange.TrimSpaces
        If gHTMLTxtRange Is Nothing Then Exit Sub
        Dim lText = gHTMLTxtRange.text
        If lText Is Nothing Then Exit Sub
        Dim lLead = Len(lText) - Len(LTrim(lText))
        Dim lTrail = Len(lText) - Len(RTrim(lText))
        If lLead = Len(lText) Then lTrail = 0
        If lLead > 0 Then gHTMLTxtRange.moveStart("character", lLead)
        If lTrail > 0 Then gHTMLTxtRange.moveEnd("character", -lTrail)
    End Sub

#End Region
End Class
