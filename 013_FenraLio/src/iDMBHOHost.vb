Imports DMLinkLibB
Imports mshtml

''' <summary>
''' What the document manager's wrapper (021's DMBHO) asks of the add-on: its options, the search
''' terms, the modes switched on and off, and the value sent.
''' </summary>
Partial Public Class iDMBHO

    Public Property SrcDocMgrLinkNavigator() As DMInterfaces.ISrcDocMgrLinkNavigator
        Get
            Return gLinkNavSDM
        End Get
        Set(ByVal vNavigator As DMInterfaces.ISrcDocMgrLinkNavigator)
            gLinkNavSDM = vNavigator
        End Set
    End Property

    ''' <summary>Links can be followed when the document manager gave its navigator.</summary>
    Public ReadOnly Property CanNavigateLinks() As Boolean
        Get
            Return gLinkNavSDM IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property HomepageUrl() As String
        Get
            Return DMUserSettings.HomepageUrl
        End Get
    End Property

    Public ReadOnly Property LinkTableText() As Boolean
        Get
            Return DMUserSettings.LinkTableText
        End Get
    End Property

    ''' <summary>The paragraph search terms, joined by "|"; setting them stores them.</summary>
    Public Property ParagraphSearches() As String
        Get
            Return cUserSettings.ActiveParagraphSearch.GetOrString()
        End Get
        Set(ByVal vTerms As String)
            Dim lSearch As New cSearch
            lSearch.SetOrString(vTerms)
            DMUserSettings.SetParagraphSearch(lSearch)
        End Set
    End Property

    Public Property TableSearches() As String
        Get
            Return cUserSettings.ActiveTableSearch.GetOrString()
        End Get
        Set(ByVal vTerms As String)
            Dim lSearch As New cSearch
            lSearch.SetOrString(vTerms)
            DMUserSettings.SetTableSearch(lSearch)
        End Set
    End Property

    Public Function ActiveParagraphSearchStrings() As IEnumerable
        Return If(CType(cUserSettings.ActiveParagraphSearch.Ors, Object()), New Object() {})
    End Function

    Public Function ActiveTableSearchStrings() As IEnumerable
        Return If(CType(cUserSettings.ActiveTableSearch.Ors, Object()), New Object() {})
    End Function

    Public Sub ActivateExcelApp()
        ActivateDestApp(DMUtilities.Win.FindWindow("XLMAIN"))
    End Sub

    ''' <summary>Takes the search terms' marks off the page.</summary>
    Public Sub ClearSearch()
        If ActiveDMHTMLPage IsNot Nothing Then ActiveDMHTMLPage.ResetSearchTermTxtRangeCollection()
    End Sub

    ''' <summary>Selects the next (previous) place the searched term was found; gives its number, 0 with none.</summary>
    Public Function SearchNextTerm() As Integer
        If ActiveDMHTMLPage Is Nothing Then Return 0
        Return ActiveDMHTMLPage.StepSearchTerm(1)
    End Function

    Public Function SearchPreviousTerm() As Integer
        If ActiveDMHTMLPage Is Nothing Then Return 0
        Return ActiveDMHTMLPage.StepSearchTerm(-1)
    End Function

    Public Function EnterRowModeFromSelectedCell() As Boolean
        If ActiveSelectedDMTextRange Is Nothing Then Return False
        Return EnterRowModeFromCell(ActiveSelectedDMTextRange.CellElement)
    End Function

    Public Function EnterColumnModeFromSelectedCell() As Boolean
        If ActiveSelectedDMTextRange Is Nothing Then Return False
        Return EnterColumnModeFromCell(ActiveSelectedDMTextRange)
    End Function

    ''' <summary>A value is selected or highlighted on the page, so there is something to send.</summary>
    Public Function OKToSendSource() As Boolean
        Return ActiveDMHTMLPage IsNot Nothing AndAlso (ActiveDMHTMLPage.SelectedDMTR IsNot Nothing OrElse ActiveDMHTMLPage.HighlightedDMTR IsNot Nothing)
    End Function

    ''' <summary>
    ''' The browser shows the source's document: its address (with vTopURLMatchGoodEnough that is
    ''' enough) and its contents as the source's definition has them.
    ''' </summary>
    Public Function OnRightPage(ByVal vSourceInfo As String, ByVal vTopURLMatchGoodEnough As Boolean) As Boolean
        If TopDMHTMLPage Is Nothing OrElse TopDMHTMLPage.HTMLDoc Is Nothing Then Return False
        Dim lSource = oDMLinkLib.iPublic.NewSourceFromXML(vSourceInfo)
        If lSource Is Nothing OrElse lSource.DocDefn.DocLocations Is Nothing OrElse lSource.DocDefn.DocLocations.Count = 0 Then Return False
        If Not iLocation.URLsMatch(CStr(lSource.DocDefn.DocLocations(1)), TopDMHTMLPage.OrigURL) Then Return False
        If vTopURLMatchGoodEnough Then Return True
        Dim lMatchCRC As Boolean
        Return TopDMHTMLPage.ContentsMatchDefn(lSource.DocDefn, lMatchCRC)
    End Function

    Public Function SendSource(ByVal vCultureResolver As SDMUtilities.Models.ICultureResolver, ByVal vNewOperator As String, ByVal vAllTheWay As Boolean, ByVal vIsContext As Boolean) As Boolean
        Return SendHTMLSourceToDestApp(vCultureResolver, vNewOperator, , , vIsContext)
    End Function

    ''' <summary>Table mode on (from the first table the search marks) or off; True when it is on.</summary>
    Public Function ToggleTableMode() As Boolean
        Select Case CType(NavigationMode, dmNavigationMode)
            Case dmNavigationMode.dmTable, dmNavigationMode.dmRow, dmNavigationMode.dmColumn, dmNavigationMode.dmCell
                EnterNoneMode()
                Return False
        End Select
        Return EnterTableMode()
    End Function

    ''' <summary>Paragraph mode on (the first paragraph the search marks highlighted) or off; True when it is on.</summary>
    Public Function ToggleParagraphMode() As Boolean
        If NavigationMode = dmNavigationMode.dmText Then
            EnterNoneMode()
            Return False
        End If
        If ActiveDMHTMLPage Is Nothing OrElse ActiveDMHTMLPage.HTMLDoc Is Nothing Then Return False
        If ReturnToMode(dmNavigationMode.dmText) Then
            NavigationMode = dmNavigationMode.dmText
            Return True
        End If
        If NextParagraph(Nothing, False, Me) Is Nothing Then Return False
        ActiveDMHTMLPage.ClearSelectedDMTR()
        ActiveDMHTMLPage.HighlightDMTR2(ActiveDMHTMLPage.NextHighlightedDMTRPara, dmSrollIntoViewOption.dmScrollAlways, False)
        ActiveDMHTMLPage.RevertParaSearchObj = cUserSettings.ActiveParagraphSearch
        ActiveDMHTMLPage.UpdateCurrentHighlightedDMTRPara()
        NavigationMode = dmNavigationMode.dmText
        Return True
    End Function

    Public Sub ToggleXlinkOnOff()
        XLinkOnForWindow = Not XLinkOnForWindow
    End Sub
End Class
