Imports DMLinkLibB
Imports DMLinkLibB.iLinkLibConst
Imports mshtml

''' <summary>
''' The BHO's settings as its host sets them, its keyboard handling (arrow keys by mode) and its
''' usage log: the members that the rest of iDMBHO, the page and the text ranges call.
''' </summary>
Partial Public Class iDMBHO

    Private gActiveHwnd As IntPtr
    Private gIEEventsOn As Boolean

    ''' <summary>The window that shows the page (keys are taken when it is in the foreground).</summary>
    Public Property ActiveHwnd() As IntPtr
        Get
            Return gActiveHwnd
        End Get
        Set(ByVal vHwnd As IntPtr)
            gActiveHwnd = vHwnd
        End Set
    End Property

    ''' <summary>The browser's own window.</summary>
    Public ReadOnly Property WindowHwnd() As IntPtr
        Get
            If gIE Is Nothing Then Return IntPtr.Zero
            Return New IntPtr(gIE.HWND)
        End Get
    End Property

    Public Property SourceApp() As dmSourceApp
        Get
            Return gSourceApp
        End Get
        Set(ByVal vSourceApp As dmSourceApp)
            gSourceApp = vSourceApp
        End Set
    End Property

    Public Property FdsDocName() As String
        Get
            Return gFdsDocName
        End Get
        Set(ByVal vName As String)
            gFdsDocName = vName
        End Set
    End Property

    Public Property FdsDocUrl() As String
        Get
            Return gFdsDocUrl
        End Get
        Set(ByVal vUrl As String)
            gFdsDocUrl = vUrl
        End Set
    End Property

    Public Property FdsUsername() As String
        Get
            Return gUsername
        End Get
        Set(ByVal vUsername As String)
            gUsername = vUsername
        End Set
    End Property

    Public Property FdsSerial() As String
        Get
            Return gSerial
        End Get
        Set(ByVal vSerial As String)
            gSerial = vSerial
        End Set
    End Property

    Public Property SyvarelUrl() As String
        Get
            Return gSyvarelUrl
        End Get
        Set(ByVal vUrl As String)
            gSyvarelUrl = vUrl
        End Set
    End Property

    Public Property CanNavigateNext() As Boolean
        Get
            Return gCanNavigateNext
        End Get
        Set(ByVal vCan As Boolean)
            gCanNavigateNext = vCan
        End Set
    End Property

    Public Property CanNavigatePrev() As Boolean
        Get
            Return gCanNavigatePrev
        End Get
        Set(ByVal vCan As Boolean)
            gCanNavigatePrev = vCan
        End Set
    End Property

    Public ReadOnly Property AttemptNumeric() As Boolean
        Get
            Return DMUserSettings.AttemptNumeric
        End Get
    End Property

    ''' <summary>Negative numbers ("-5", "(5)") are taken as values.</summary>
    Public ReadOnly Property ExportNegative() As Boolean
        Get
            Return DMUserSettings.ExportNegative
        End Get
    End Property

    ''' <summary>The page of the browser's top document; frames have their own pages.</summary>
    Friend Property TopDMHTMLPage() As cDMHTMLPage
        Get
            Return gTopDMHTMLPage
        End Get
        Set(ByVal vPage As cDMHTMLPage)
            gTopDMHTMLPage = vPage
        End Set
    End Property

    ''' <summary>The page that shows vHTMLDoc: the top page or one of its frames.</summary>
    Friend Function MyDMPage(ByVal vHTMLDoc As HTMLDocument) As cDMHTMLPage
        If gTopDMHTMLPage Is Nothing OrElse vHTMLDoc Is Nothing Then Return Nothing
        If gTopDMHTMLPage.HTMLDoc Is vHTMLDoc Then Return gTopDMHTMLPage
        If gTopDMHTMLPage.DMFrames Is Nothing Then Return Nothing
        For Each lPage As cDMHTMLPage In gTopDMHTMLPage.DMFrames
            If lPage.HTMLDoc Is vHTMLDoc Then Return lPage
        Next
        Return Nothing
    End Function

    ''' <summary>Logs what the user did, by which means, in which mode.</summary>
    Friend Sub LogUsage(ByVal vAction As String, ByVal vSource As EventSource, ByVal vMode As dmNavigationMode, Optional ByVal vDetail As String = "")
        Dim lProperties As New Generic.List(Of Generic.KeyValuePair(Of String, String)) From {
            New Generic.KeyValuePair(Of String, String)("Source", vSource.ToString()),
            New Generic.KeyValuePair(Of String, String)("Mode", vMode.ToString())}
        If vDetail <> "" Then lProperties.Add(New Generic.KeyValuePair(Of String, String)("Detail", vDetail))
        SDMUtilities.Utilities.UsageLogger.Log(vAction, lProperties)
    End Sub

    ''' <summary>Logs the choice made when the target cells were occupied.</summary>
    Private Sub LogExportReplaceUsage(ByVal vTransferOption As iLinkLibPublic.dmTransferOptions)
        LogUsage("ExportToOccupiedCell", EventSource.Mouse, CType(NavigationMode, dmNavigationMode), vTransferOption.ToString())
    End Sub

    ''' <summary>Tells the listeners the text of the highlighted range (vSelected: it is also selected).</summary>
    Friend Sub SetHighlightedDMTRStr(ByVal vText As String, ByVal vSelected As Boolean)
        If vSelected Then RaiseEvent SelectedTextChange(vText)
    End Sub

    ''' <summary>
    ''' Sends the selected or highlighted value to the destination application, its numbers read in
    ''' the culture the selection suggests (the machine's when it suggests none).
    ''' </summary>
    Friend Function SendHtmlSource(ByVal vNewOperator As String, ByVal vAllTheWay As Boolean, ByVal vIsContext As Boolean) As Boolean
        Return SendHTMLSourceToDestApp(New SelectionCultureResolver(Me), vNewOperator, , , vIsContext)
    End Function

    Private Class SelectionCultureResolver
        Implements SDMUtilities.Models.ICultureResolver

        Private ReadOnly gBHO As iDMBHO

        Public Sub New(ByVal vBHO As iDMBHO)
            gBHO = vBHO
        End Sub

        Public Function ResolveCulture() As Globalization.CultureInfo Implements SDMUtilities.Models.ICultureResolver.ResolveCulture
            Dim lCultures = gBHO.GuessCultureUnderCellMode()
            If lCultures Is Nothing OrElse lCultures.Count = 0 Then Return Globalization.CultureInfo.CurrentCulture
            Return lCultures(0)
        End Function
    End Class

    ''' <summary>Leaves every mode: no highlight, no selection.</summary>
    Public Sub EnterNoneMode()
        If Not ActiveDMHTMLPage Is Nothing Then ActiveDMHTMLPage.ClearSelectionAndHighlights()
        NavigationMode = dmNavigationMode.dmNone
    End Sub

    Private Sub ActivateDestApp(ByVal vHwnd As IntPtr)
        If vHwnd <> IntPtr.Zero Then DMVBLibB.iWinAPI.ReallySetForegroundWindow(vHwnd)
    End Sub

    ''' <summary>
    ''' The keyboard hook's key (wParam: the virtual key; lParam bit 31 set: released). Arrows and
    ''' Esc are handled on key down, with Ctrl as pressed; True when the key was used.
    ''' </summary>
    Friend Function KeyListener(ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
        If lParam < 0 Then Return False
        Dim lCtrl = (System.Windows.Forms.Control.ModifierKeys And System.Windows.Forms.Keys.Control) = System.Windows.Forms.Keys.Control
        Select Case wParam
            Case 27
                Return Esc_Press()
            Case 37 To 40
                Return Navigate(wParam, lCtrl)
        End Select
        Return False
    End Function

    ''' <summary>Up: the previous table, row, cell above or paragraph, by mode.</summary>
    Friend Function UpArrow_Press(Optional ByVal vCtrl As Boolean = False) As Boolean
        Return VerticalArrow_Press(True, vCtrl)
    End Function

    Friend Function DownArrow_Press(Optional ByVal vCtrl As Boolean = False) As Boolean
        Return VerticalArrow_Press(False, vCtrl)
    End Function

    ''' <summary>Ctrl goes through all tables or paragraphs; without it only those the search terms mark.</summary>
    Private Function VerticalArrow_Press(ByVal vUp As Boolean, ByVal vCtrl As Boolean) As Boolean
        Dim lAction = If(vUp, "UpArrow_PressHTML", "DownArrow_PressHTML")
        Dim lDMTR As iDMTextRange = Nothing
        Select Case NavigationMode
            Case dmNavigationMode.dmTable
                If vUp Then NavigatePrevTable(Not vCtrl) Else NavigateNextTable(Not vCtrl)
            Case dmNavigationMode.dmText
                If vUp Then NavigatePrevParagraph(Not vCtrl) Else NavigateNextParagrah(Not vCtrl)
            Case dmNavigationMode.dmRow
                Dim lRow As IHTMLTableRow = ActiveHighlightedDMTextRange.RowElement
                If lRow Is Nothing Then Return False
                Dim lTable As IHTMLTable = ActiveHighlightedDMTextRange.TableElement
                Dim lIndex = lRow.rowIndex + If(vUp, -1, 1)
                If lIndex < 0 OrElse lIndex >= lTable.rows.length Then Return True
                ActiveDMHTMLPage.HighlightDMTR2(NewDMTextRange(Me, , lTable.rows.item(lIndex)), dmSrollIntoViewOption.dmScrollIfNotInView, True)
            Case dmNavigationMode.dmCell
                Dim lCell = If(vUp, CellUp(ActiveSelectedDMTextRange.CellElement, Me, vCtrl, lDMTR), CellDown(ActiveSelectedDMTextRange.CellElement, Me, vCtrl, lDMTR))
                If lCell Is Nothing OrElse lDMTR Is Nothing OrElse lDMTR.InnerText = "" Then Return True
                ActiveDMHTMLPage.SelectDMTR2(lDMTR)
            Case Else
                Return False
        End Select
        LogUsage(lAction, EventSource.KeyBoard, CType(NavigationMode, dmNavigationMode))
        Return True
    End Function
End Class
