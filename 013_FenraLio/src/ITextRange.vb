' Declares what a highlightable piece of document text must offer, whether it is one range or
' several. It covers highlighting and reverting, comparing, overlapping, scrolling, copying, and
' reading the text, tag and nearby words. It also covers building a link step from a character
' position. Through ICultureDependent it also exposes culture-dependent content.
Imports DMLinkLibB

Public Interface ITextRange
    Inherits SDMUtilities.Models.ICultureDependent

    Sub Highlight(ByVal highlightColor As String, ByVal shouldHighlightTableStructure As Boolean)
    Function Overlaps(ByVal textRange As ITextRange) As Boolean
    Sub ScrollIntoView(ByVal scrollOption As mHTML.dmSrollIntoViewOption)
    Function IsEqual(ByVal textRange As ITextRange) As Boolean
    Sub RevertHighlighting()
    Sub RevertTableBorderHighlighting()
    Function TableElement() As mshtml.IHTMLTable
    Function Duplicate() As ITextRange
    Function GetContext(Optional wordLength As Integer = 5) As String
    ReadOnly Property InnerText As String
    ReadOnly Property TagName As String
    ReadOnly Property IsSingleRange As Boolean
    Function BuildStepByCharPos(Optional ByRef rParentElement As mshtml.IHTMLElement = Nothing, Optional vIsTableCell As Boolean = False) As iStep
End Interface
