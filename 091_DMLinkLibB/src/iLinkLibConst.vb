''' <summary>
''' Holds the library's enumerations (host and target applications, source applications,
''' document-load and locate outcomes, step methods, tab targets) and turns a locate outcome into a
''' message for the user. Several enums give a second name to an existing value, so the two names
''' compare equal and a Select Case on one also matches the other. The load and locate outcomes use
''' -1 for success and 0 for uninitialised, so a new variable left at its default zero never reads
''' as success.
''' </summary>
Public Class iLinkLibConst

#Region " Enumerations "

    ''' <summary>
    ''' Implicit values: rensaLor is 0 and dmOnline is 1.
    ''' </summary>
    Public Enum dmAppType
        rensaLor
        dmOnline
    End Enum

    Public Enum dmDestApp
        dmDestAppExcel = 1
        dmDestAppPowerPoint = 2
        dmDestAppWord = 3
    End Enum

    Public Enum dmDestinationType
        dmHomePage = 0
        dmUrl = 1
        dmLink = 2
    End Enum

    Public Enum dmDocLoad
        ''' <summary>
        ''' OK is -1, not 0, so a dmDocLoad left at its default reads as dmDocLoadUninit.
        ''' </summary>
        dmDocLoadOK = -1
        dmDocLoadUninit = 0
        dmDocLoadCantFindPage = 1
        dmDocNoRegDefn = 2
        dmDocSizeNoMatch = 3
        dmDocBodyStartNoMatch = 4
        dmDocMustPrompt = 5
        dmDocCanceled = 6
    End Enum

    Public Enum dmLocateResult
        dmLocateOK = -1
        dmLocateUninit = 0
        dmLocateUnknownError = 27
        dmLocateNoHTMLTxtRange = 38
        dmLocateNoHTMLDoc = 39
        dmLocateNoHTMLElement = 40
        dmLocateNoSourceObject = 41
        dmLocateWrongMethodSourceApp = 42
        dmLocateBrowserLaunchIssue = 43
        dmLocateBrowserNotOpen = 44
        dmLocateFileFoundButReadOnly = 45
        dmLocateDMSNA = 46
        dmLocateContentsDontMatch = 47
        dmNoCacheExists = 48
        ''' <summary>
        ''' These aliases share values with the names above, so LocateResultMsg answers
        ''' dmSourceOpened as "The source was found" and dmDocNotOpen as "The source document is not
        ''' open".
        ''' </summary>
        dmSourceOpened = dmLocateOK
        dmDocNotOpen = dmLocateNoHTMLDoc
        dmDMTextRangeNoLongerExists = dmLocateNoHTMLTxtRange
        dmDMElementNoLongerExists = dmLocateNoHTMLElement
        dmUnKnownNavmethod = dmLocateWrongMethodSourceApp
        dmBadSourceObject = dmLocateNoSourceObject
        'change the following value so we can throw the exception
        dmLocateUserAbortNoMsg = 100
    End Enum

    Public Enum dmLocationType
        dmLocTypeUnknown
        dmLocTypeNTFS
        dmLocTypeURL
        dmLocTypeDMS
    End Enum

    Public Enum dmSourceApp
        dmSourceAppExcel = 1
        dmSourceAppPowerPoint = 2
        dmSourceAppWord = 3
        dmSourceAppIE = 4
        dmSourceAppAdobe = 5
        ''' <summary>
        ''' The value 6 is not used: the numbering jumps from dmSourceAppAdobe (5) to 7.
        ''' </summary>
        dmSourceAppBelreVo = 7
        dmSourceAppDocMgrHtml = 8
        dmSourceAppDocMgrPdf = 9
        dmSourceAppDocMgrHtmlOnline = 10
        dmSourceAppDocMgrPdfOnline = 11
        ''' <summary>The document manager's own PDF (named by its FDS document name).</summary>
        dmSrcPDFX = dmSourceAppDocMgrPdf
        ''' <summary>A PDF linked by its address (the linked item wizard).</summary>
        dmSrcWebLink = dmSourceAppDocMgrPdfOnline
        ''' <summary>The workstation's own documents (the browser add-on inside it).</summary>
        dmFDSTPEXEC = dmSourceAppBelreVo
        ''' <summary>
        ''' dmSrcDocMgr equals 8. dmSrcPDFX (9) and dmSrcWebLink (11) are the two values that
        ''' IsSrcDocMgrPdfApp in iLinkLibPublic tests for.
        ''' </summary>
        dmSrcDocMgr = dmSourceAppDocMgrHtml
        ''' <summary>
        ''' The list continues at 12, after the last online value (11).
        ''' </summary>
        dmPortfolio = 12
        dmWatchlist = 13
    End Enum

    Public Enum dmStepMethod
        dmMethodHTMLDocByURL = 1
        dmMethodHTMLDocClickAnchor = 2
        dmMethodHTMLDocClickForm = 3
        dmMethodHTMLElementByTagIdx = 4
        dmMethodHTMLTxtRangeByCharPos = 5
        dmMethodBasicDelimitedList = 6
        dmMethodHTMLTableCellTxtRange = 7
        ''' <summary>
        ''' Aliases for 4, 5 and 7. iStep keeps its StepMethod as a plain Integer, so these numbers
        ''' are what it reads and writes.
        ''' </summary>
        dmElementByTagIdx = dmMethodHTMLElementByTagIdx
        dmTxtRangeByCharPos = dmMethodHTMLTxtRangeByCharPos
        ''' <summary>A text range made from a whole element.</summary>
        dmDMTxtRange = dmMethodHTMLTableCellTxtRange
    End Enum

    ''' <summary>
    ''' Implicit values: dmSameTab is 0, dmNewTab is 1 and dmNewWindow is 2.
    ''' </summary>
    Public Enum dmTargetControlType
        dmSameTab
        dmNewTab
        dmNewWindow
    End Enum

#End Region


    ''' <summary>What a locate result tells the user.</summary>
    Public Function LocateResultMsg(vResult As dmLocateResult) As String
        ' Only nine results have their own message. Every other value falls to the generic
        ' message: Uninit, UnknownError, BrowserLaunchIssue, FileFoundButReadOnly, DMSNA and
        ' UserAbortNoMsg.
        Select Case vResult
            Case dmLocateResult.dmLocateOK : Return "The source was found"
            Case dmLocateResult.dmLocateNoHTMLDoc : Return "The source document is not open"
            Case dmLocateResult.dmLocateNoHTMLElement : Return "The source's part of the page no longer exists"
            Case dmLocateResult.dmLocateNoHTMLTxtRange : Return "The source's text no longer exists in the page"
            Case dmLocateResult.dmLocateNoSourceObject : Return "The link holds no valid source"
            Case dmLocateResult.dmLocateWrongMethodSourceApp : Return "The source cannot be found this way"
            Case dmLocateResult.dmNoCacheExists : Return "The source page has changed and no cached copy of it was kept"
            Case dmLocateResult.dmLocateContentsDontMatch : Return "The source document has changed"
            Case dmLocateResult.dmLocateBrowserNotOpen : Return "The browser is not open"
            Case Else : Return "The source could not be found"
        End Select
    End Function
End Class
