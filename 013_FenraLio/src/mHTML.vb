' Shared HTML vocabulary: tag-name constants, the transparent colour value and enums for
' scrolling, scroll position and which element kinds count as relevant. Also holds an XLink
' settings object and a currency-value search that delegates to the numeric-value search.
Partial Public Module mHTML

    Public Const dmHTMLTagBody As String = "BODY"
    Public Const dmHTMLTagTableBody As String = "TBODY"
    Public Const dmHTMLTagTable As String = "TABLE"
    Public Const dmHTMLTagTableRow As String = "TR"
    Public Const dmHTMLTagTableCell As String = "TD"
    Public Const dmHTMLTagParagraph As String = "P"
    Public Const dmHTMLTagDiv As String = "DIV"
    Public Const dmHTMLTagPre As String = "PRE"
    Public Const dmHTMLTagDMTextRange As String = "DMTextRange"

    Public Const dmHTMLColorNone As String = "transparent"

    ''' <summary>
    ''' Built during module initialisation from oDMLinkLib.iPublic. mDOM.Init must have created
    ''' oDMLinkLib before this module is first used, or this dereferences Nothing.
    ''' </summary>
    Private dmXlinkSetting As New SDMUtilities.Utilities.XLinkSettings(oDMLinkLib.iPublic)

    Public Enum dmSrollIntoViewOption
        dmScrollAlways
        dmScrollIfNotInView
        dmScrollIfNotInFullView
        dmScrollNever
    End Enum

    Public Enum dmRelevantHTMLTags
        dmAny
        dmMinor
        dmTextRelated
        dmTableRelated
        dmTextOrTableRelated

        dmBodyOnly
        dmParagraphsOnly
        dmTablesOnly
        dmTableRowsOnly
        dmTableCellsOnly
        dmCommentsOnly
    End Enum

    Public Enum dmScrollIntoViewPos
        dmTopOfPage
        dmOneFifthDown
        dmTwoFifthsDown
        dmThreeFifthsDown
        dmFourFifthsDown
        dmBottomOfPage
    End Enum

    ''' <summary>
    ''' Forwards to NextNumericValue with the third and sixth flags fixed to False and the fifth
    ''' fixed to True. Only the highlighted-element restriction is passed through.
    ''' </summary>
    Public Function NextCurrencyValue( _
                ByVal vTR As mshtml.IHTMLTxtRange _
                , ByVal vBHO As iDMBHO _
                , Optional ByVal vOnlyInHighlightedElement As Boolean = False) As iDMTextRange
        Return NextNumericValue(vTR, vBHO, False, vOnlyInHighlightedElement, True, False)
    End Function
End Module
