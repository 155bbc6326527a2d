' Browser helper that attaches to one browser window, keeps a model of the page shown in it,
' drives keyboard navigation through tables, rows, columns, cells and paragraphs, and turns the
' current selection or highlight into link sources and styles sent to a destination application.
' Init registers the instance in mDOM.gCollBHO under the window-handle key, and turning IEEventsOn
' on installs the keyboard hook and rebuilds the page model through RunNavigateEvent; OnDispose
' undoes both. Nearly every action reads ActiveDMHTMLPage's SelectedDMTR and HighlightedDMTR and
' changes them through HighlightDMTR2 and SelectDMTR2, and every mode change goes through the
' NavigationMode setter, which posts status text and raises NavigationModeChange. Outbound data
' flows from BuildSource and CreateLinkStyle into SendSourceToDestApp, while ViewSource and
' EditSource replay a stored source's location steps in LocateSourceDMTR to reselect it on the
' page.
Imports DMLinkLibB
Imports DMLinkLibB.iLinkLibConst
Imports System.Globalization
Imports DMVBLibB
Imports mshtml

Partial Public Class iDMBHO
    Inherits EvtaTra.DisposableBase

    ''' <summary>
    ''' Tokens that ShowFdsUserInfo substitutes in a document URL; only occurrences directly
    ''' preceded by "=" are replaced, so each token is matched only as a query value such as "u="
    ''' followed by the token.
    ''' </summary>
    Const gcUsernamePlaceholder As String = "$$FDS_USER$$"
    Const gcSerialPlaceholder As String = "$$FDS_SERIAL$$"

    ''' <summary>
    ''' Browser object handed to Init; navigation, source location and hook setup all read its
    ''' Document and window from here.
    ''' </summary>
    Private WithEvents gIE As SHDocVw.InternetExplorer
    ''' <summary>
    ''' Second reference to the same browser, filled from gIE only when IEEventsOn is switched on.
    ''' </summary>
    Private WithEvents gEventsIE As SHDocVw.InternetExplorer
    ''' <summary>
    ''' Created lazily by Init or DMUserSettings; its two search-string change events are re-raised
    ''' to this object's listeners by the handlers near the end of the class.
    ''' </summary>
    Private WithEvents gUserSettings As cUserSettings

    Private gSyvarelUrl As String
    Private gUsername As String
    Private gSerial As String
    Private gFdsDocName As String
    Private gFdsDocUrl As String
    ''' <summary>
    ''' Read directly by SetStatusText and EnsureLoaded; the dmFDSTPEXEC value switches status
    ''' output to a posted window message and suppresses the keyboard hook.
    ''' </summary>
    Private gSourceApp As DMLinkLibB.iLinkLibConst.dmSourceApp
    ''' <summary>
    ''' String form of the window handle passed to Init; it is the key in mDOM.gCollBHO, and
    ''' ParentWindowHwnd and SetStatusTextBelreVo convert it back to an Integer handle.
    ''' </summary>
    Private gKey As String
    Private gNavigationMode As dmNavigationMode
    ''' <summary>
    ''' Last mode and instruction pair posted by SetStatusTextBelreVo, kept so an identical pair is
    ''' not posted twice in a row.
    ''' </summary>
    Private gNavModeLastSent As dmNavigationMode
    Private gNavMsgLastSent As dmNavInstructions

    Private gTopDMHTMLPage As cDMHTMLPage
    ''' <summary>
    ''' Page that all selection, highlight and navigation work acts on; it is replaced through the
    ''' ActiveDMHTMLPage setter, which saves the old page's markup, and RunNavigateEvent leaves it
    ''' Nothing when the top page is a frameset.
    ''' </summary>
    Private gActiveDMHTMLPage As cDMHTMLPage

    Private gLinkNavSDM As DMInterfaces.ISrcDocMgrLinkNavigator

    ''' <summary>
    ''' Init starts both directions as available; the table and paragraph navigation methods switch
    ''' them off when a search finds nothing.
    ''' </summary>
    Private gCanNavigateNext As Boolean
    Private gCanNavigatePrev As Boolean

    ''' <summary>
    ''' Passed to LogUsage to record where an action came from; every LogUsage call here passes
    ''' KeyBoard.
    ''' </summary>
    Friend Enum EventSource As Integer
        KeyBoard = 0
        HotKey = 1
        Mouse = 2
    End Enum

    ''' <summary>
    ''' Raised by the NavigationMode setter on every assignment, including assigning the current
    ''' value again.
    ''' </summary>
    Public Event NavigationModeChange(ByVal vNavigationMode As Integer)
    Public Event StatusTextChange(ByVal vText As String)
    Public Event OnParagraphSearchStrChange(ByVal lStr As String)
    Public Event OnTableSearchStrChange(ByVal lStr As String)
    Public Event SelectedTextChange(ByVal lStr As String)
    ''' <summary>
    ''' Raised for user-facing notices: no further table or paragraph found, or a send with no
    ''' numbers in the selection.
    ''' </summary>
    Public Event NeedsToShowInfo(ByVal lStr As String)

    ''' <summary>
    ''' Setup runs in a fixed order and ends with registration in mDOM.gCollBHO, which OnDispose
    ''' reverses. A failing mDOM.Init is only logged and setup continues; any runtime error jumps to
    ''' Block_Err, is logged, and skips the remaining steps, so a failure before the Add leaves the
    ''' instance unregistered.
    ''' </summary>
    Public Sub Init(ByVal rWebBrowser2 As SHDocVw.IWebBrowser2, ByVal vHwnd As Integer)
        On Error GoTo Block_Err

        Dim lResultString As String = String.Empty

        gIE = rWebBrowser2
        gKey = CStr(vHwnd)
        ' Seeds the last-sent instruction with -1 rather than the default zero, so the first
        ' SetStatusTextBelreVo call is compared against a value that was never posted.
        gNavMsgLastSent = -1

        gCanNavigateNext = True
        gCanNavigatePrev = True

        If Not mDOM.Init(lResultString) Then
            Call EvtaTra.Utilities.Logger.LogError(lResultString)
        End If

        If gUserSettings Is Nothing Then
            gUserSettings = New cUserSettings
        End If

        ' Stored as an IntPtr so window lookups such as EnsureLoaded's child-window search can use
        ' it.
        Me.ActiveHwnd = New IntPtr(vHwnd)

        ' The key is the handle string; calling Init twice for the same handle makes the keyed Add
        ' raise, and Block_Err only logs it.
        Call mDOM.gCollBHO.Add(Me, gKey)

Block_Exit:
        Exit Sub

Block_Err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume Block_Exit
    End Sub

    ''' <summary>
    ''' Gathers every cell of the table that contains the current highlight and asks
    ''' NumberFormatParser which cultures could parse those values together. Returns Nothing without
    ''' a page, without a highlight, or on any error, which is logged rather than thrown.
    ''' </summary>
    Public Function GuessCultureUnderTableMode() As Generic.List(Of CultureInfo)
        Try
            If ActiveDMHTMLPage Is Nothing OrElse ActiveDMHTMLPage.HighlightedDMTR Is Nothing Then
                Return Nothing
            End If
            Return SDMUtilities.Utilities.NumberFormatParser.GuessPossibleCultures(mTable.GetAllTableCells(ActiveDMHTMLPage.HighlightedDMTR.TableElement))
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("Failed to guess culture under table mode", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cell-mode counterpart: only the selected range is examined, not the highlight, and a failure
    ''' is logged as a warning at level 3 instead of an error.
    ''' </summary>
    Public Function GuessCultureUnderCellMode() As Generic.List(Of CultureInfo)

        Try

            If ActiveDMHTMLPage Is Nothing Then Return Nothing

            If ActiveDMHTMLPage.SelectedDMTR Is Nothing Then Return Nothing

            Return SDMUtilities.Utilities.NumberFormatParser.GuessPossibleCultures(ActiveDMHTMLPage.SelectedDMTR)

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogWarning("Failed to guess culture under cell mode", ex, 3)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Source for the current selection, or for the highlight when nothing is selected. Context
    ''' sends never attempt numeric parsing; otherwise the user's AttemptNumeric setting decides.
    ''' Returns Nothing when there is no page, neither range exists, BuildSource fails, or an
    ''' exception is caught and logged.
    ''' </summary>
    Public ReadOnly Property LinkSourceToSend(cultureResolver As SDMUtilities.Models.ICultureResolver, Optional vIsContext As Boolean = False) As iSource
        Get
            Try

                If ActiveDMHTMLPage Is Nothing Then Return Nothing

                If ActiveDMHTMLPage.SelectedDMTR Is Nothing And ActiveDMHTMLPage.HighlightedDMTR Is Nothing Then Return Nothing

                Dim lSrc As iSource
                Dim selectedOrHighlightedTextRange As ITextRange


                ' Selection wins over highlight, so a cell selected inside a highlighted table
                ' produces a source for that cell only.
                If ActiveDMHTMLPage.SelectedDMTR IsNot Nothing Then
                    selectedOrHighlightedTextRange = ActiveDMHTMLPage.SelectedDMTR
                Else
                    selectedOrHighlightedTextRange = ActiveDMHTMLPage.HighlightedDMTR
                End If


                If vIsContext Then
                    lSrc = BuildSource(selectedOrHighlightedTextRange, cultureResolver, False, False, False)
                Else
                    lSrc = BuildSource(selectedOrHighlightedTextRange, cultureResolver, DMUserSettings.AttemptNumeric, False, False)
                End If


                If lSrc Is Nothing Then Return Nothing

                ' A zero file size in the document definition is only logged; the source is still
                ' returned and sent.
                If lSrc.DocDefn.FileSize = 0 Then
                    EvtaTra.Utilities.Logger.LogInfo("DocDefn.FileSize = 0!!!")
                End If

                Return lSrc

            Catch ex As Exception
                EvtaTra.Utilities.Logger.LogError(ex)
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Style for the selection only; a highlight alone gives Nothing. The date checks are allowed,
    ''' and the currency and percentage flags keep their False defaults, so the result is a date,
    ''' full-date, numeric or plain style.
    ''' </summary>
    Friend ReadOnly Property LinkStyleToSend(Optional vIsContext As Boolean = False)
        Get
            Try

                If ActiveDMHTMLPage Is Nothing Then Return Nothing

                If ActiveDMHTMLPage.SelectedDMTR Is Nothing Then Return Nothing

                Return CreateLinkStyle(ActiveDMHTMLPage.SelectedDMTR.InnerText, vIsContext, True, False)

            Catch ex As Exception
                EvtaTra.Utilities.Logger.LogError(ex)
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' An explicit rDMTR takes priority; otherwise only the selection is used. Numeric parsing is
    ''' never attempted here, unlike LinkSourceToSend with a non-context send.
    ''' </summary>
    Friend ReadOnly Property LinkSourceToSendWithSpecifiedTextRange(ByVal vCultureResolver As SDMUtilities.Models.ICultureResolver,
                                                   Optional ByVal vIsContext As Boolean = False, Optional ByVal rDMTR As iDMTextRange = Nothing) As iSource
        Get
            Try
                Dim theTextRange As iDMTextRange
                If (rDMTR Is Nothing) Then
                    If ActiveDMHTMLPage Is Nothing Then Return Nothing
                    If ActiveDMHTMLPage.SelectedDMTR Is Nothing Then Return Nothing
                    theTextRange = ActiveDMHTMLPage.SelectedDMTR
                Else
                    theTextRange = rDMTR
                End If

                Return BuildSource(theTextRange, vCultureResolver, False, False, False)

            Catch ex As Exception
                EvtaTra.Utilities.Logger.LogError(ex)
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Falls back from an explicit range to the selection and then to the highlight. The range's
    ''' own StripCurrencyUnit and EndsWithPercentage values are passed on, so CreateLinkStyle can
    ''' mark a numeric value as currency or percent. An error is logged and the property returns
    ''' Nothing.
    ''' </summary>
    Friend ReadOnly Property LinkStyleToSendWithSpecifiedTextRange(Optional ByVal vIsContext As Boolean = False, Optional ByVal rDMTR As iDMTextRange = Nothing,
                                                                   Optional ByVal vTryToStyleAsDate As Boolean = True)
        Get
            On Error GoTo Block_Err
            Dim theTextRange As iDMTextRange
            If (rDMTR Is Nothing) Then
                If ActiveDMHTMLPage Is Nothing Then Return Nothing
                If ActiveDMHTMLPage.SelectedDMTR Is Nothing Then
                    If ActiveDMHTMLPage.HighlightedDMTR Is Nothing Then Return Nothing
                    theTextRange = ActiveDMHTMLPage.HighlightedDMTR
                Else
                    theTextRange = ActiveDMHTMLPage.SelectedDMTR
                End If
            Else
                theTextRange = rDMTR
            End If

            Return CreateLinkStyle(theTextRange.InnerText, vIsContext, vTryToStyleAsDate, theTextRange.StripCurrencyUnit, theTextRange.EndsWithPercentage)
Block_Exit:
            Exit Property

Block_Err:
            Call EvtaTra.Utilities.Logger.LogError(Err.Description)
            Resume Block_Exit

        End Get
    End Property

    ''' <summary>
    ''' Walks up the window chain from the handle in gKey until GetParent returns zero and returns
    ''' the last handle reached. Example: handle 100 whose parent is 200, whose parent is 0, yields
    ''' 200; a handle with no parent yields itself. Used as the owner of message boxes.
    ''' </summary>
    Public ReadOnly Property ParentWindowHwnd() As Integer
        Get
            On Error GoTo Block_Err

            Dim lHwnd As Integer
            Dim lParenthWnd As Integer

            lHwnd = CInt(gKey)

            Do
                lParenthWnd = DMUtilities.Win.GetParent(lHwnd)
                ' A nonzero Integer converts to True, so the loop continues while a parent exists.
                If lParenthWnd Then
                    lHwnd = lParenthWnd
                Else
                    Exit Do
                End If
            Loop

            Return lHwnd

Block_Exit:
            Exit Property

Block_Err:
            Call EvtaTra.Utilities.Logger.LogError(Err.Description)
            Resume Block_Exit
        End Get
    End Property

    ''' <summary>
    ''' Switching on copies gIE into the events reference, installs the keyboard hook and rebuilds
    ''' the page model; switching off removes the hook and clears selection and highlights. There is
    ''' no early exit for an unchanged value, so setting True again reruns NavigateEvent.
    ''' </summary>
    Public Property IEEventsOn() As Boolean
        Get
            Return gIEEventsOn
        End Get
        Set(ByVal vOn As Boolean)
            On Error GoTo Block_Err
            gIEEventsOn = vOn

            If vOn Then
                gEventsIE = gIE
                Call EnsureLoaded()
                Call NavigateEvent()
            Else
                Call ReleaseHotkeyHook()

                ' With no page there is nothing to clear, but the hook has already been released
                ' by this point.
                If ActiveDMHTMLPage Is Nothing Then Exit Property

                Call ActiveDMHTMLPage.ClearSelectionAndHighlights()
            End If

Block_Exit:
            Exit Property

Block_Err:
            Call EvtaTra.Utilities.Logger.LogError(Err.Description)
            Resume Block_Exit
        End Set
    End Property

    ''' <summary>
    ''' Assigning the same instance is a no-op, so SaveMarkup runs only on a real change; assigning
    ''' Nothing still saves the outgoing page first.
    ''' </summary>
    Public Property ActiveDMHTMLPage() As cDMHTMLPage
        Get
            Return gActiveDMHTMLPage
        End Get
        Set(ByVal rDMHTMLPage As cDMHTMLPage)
            On Error GoTo Block_Err

            If gActiveDMHTMLPage Is rDMHTMLPage Then Exit Property
            If Not gActiveDMHTMLPage Is Nothing Then Call gActiveDMHTMLPage.SaveMarkup()

            gActiveDMHTMLPage = rDMHTMLPage

Block_Exit:
            Exit Property

Block_Err:
            Call EvtaTra.Utilities.Logger.LogError(Err.Description)
            Resume Block_Exit
        End Set
    End Property

    ''' <summary>
    ''' Stores the mode, posts the matching status instruction and raises NavigationModeChange.
    ''' Because the event fires unconditionally, callers such as Esc_Press assign the current mode
    ''' to itself to clear the previous highlight and rebroadcast the status.
    ''' </summary>
    Public Property NavigationMode() As Integer
        Get
            Return gNavigationMode
        End Get
        Set(ByVal vNavigationMode As Integer)

            On Error GoTo block_err

            ' Clearing the previous highlight matters because table and paragraph navigation and
            ' the arrow handlers refuse to act while PrevHighlightedDMTR is set.
            If Not ActiveDMHTMLPage Is Nothing Then
                ActiveDMHTMLPage.PrevHighlightedDMTR = Nothing
            End If

            gNavigationMode = vNavigationMode

            Select Case vNavigationMode
                Case dmNavigationMode.dmNone
                    Call SetStatusText(dmNavInstructions.dmNavNone)

                Case dmNavigationMode.dmTable
                    Call SetStatusText(dmNavInstructions.dmNavTable)

                Case dmNavigationMode.dmRow
                    Call SetStatusText(dmNavInstructions.dmNavRow)

                Case dmNavigationMode.dmCell
                    Call SetStatusText(dmNavInstructions.dmNavCell)

                Case dmNavigationMode.dmText
                    Call SetStatusText(dmNavInstructions.dmNavText)

                ' Column mode posts no status instruction, so the last status text stays in place,
                ' but the event below still fires.
                Case dmNavigationMode.dmColumn

            End Select

            RaiseEvent NavigationModeChange(vNavigationMode)

block_exit:
            Exit Property

block_err:
            Call EvtaTra.Utilities.Logger.LogError(Err.Description)
            Resume block_exit

        End Set
    End Property

    ''' <summary>
    ''' Creates the settings object on first use, so callers never see Nothing unless construction
    ''' itself fails, in which case the error is logged and Nothing is returned.
    ''' </summary>
    Friend ReadOnly Property DMUserSettings() As cUserSettings
        Get
            On Error GoTo block_err

            If gUserSettings Is Nothing Then
                gUserSettings = New cUserSettings
            End If
            Return gUserSettings

block_exit:
            Exit Property

block_err:
            Call EvtaTra.Utilities.Logger.LogError(Err.Description)
            Resume block_exit

        End Get
    End Property

    ''' <summary>
    ''' The on/off state lives in the user settings, not in this object. Setting the same value is a
    ''' no-op; a change also switches browser event handling through IEEventsOn, which installs or
    ''' removes the hook.
    ''' </summary>
    Public Property XLinkOnForWindow() As Boolean
        Get
            Return DMUserSettings.XLinkOnForWindow
        End Get
        Set(ByVal vIsOn As Boolean)
            On Error GoTo block_err

            If vIsOn = DMUserSettings.XLinkOnForWindow Then Exit Property

            DMUserSettings.XLinkOnForWindow = vIsOn
            IEEventsOn = vIsOn

block_exit:
            Exit Property

block_err:
            Call EvtaTra.Utilities.Logger.LogError(Err.Description)
            Resume block_exit

        End Set
    End Property

    ''' <summary>
    ''' Returns the variant form of a style, tested in a fixed order: year, then full date, then
    ''' number. A value that IsYear accepts is styled dmDate and returned before the full-date and
    ''' number checks. For a number, currency wins over percent when both flags are set, and
    ''' non-numeric text ignores both. For a context send or a missing link library, the jump skips
    ''' every Return, so the result is Nothing.
    ''' </summary>
    Public Function CreateLinkStyle(ByVal vValue As String,
                                    Optional ByVal vIsContext As Boolean = False,
                                    Optional ByVal vTryToStyleAsDate As Boolean = True,
                                    Optional ByVal vStartWithValidCurrencyValue As Boolean = False,
                                    Optional ByVal vEndWithPercentageMark As Object = False)
        On Error GoTo block_err

        Dim lStyle As New DMLinkLibB.iDMStyle

        If vIsContext OrElse oDMLinkLib Is Nothing OrElse oDMLinkLib.iPublic Is Nothing Then
            GoTo block_exit
        End If

        ' Replaces the locally constructed style with one created by the link library before any
        ' checks write to it.
        lStyle = oDMLinkLib.iPublic.NewDMStyle

        If vTryToStyleAsDate Then

            If oDMVBLib.iString.IsYear(vValue) Then
                lStyle.IsNumeric_Renamed = True
                lStyle.NumberType = DMLinkLibB.iDMStyle.dmStyleNumberType.dmDate
                Return lStyle.GetVar
            End If

            If oDMLinkLib.iPublic.iParseLib.IsValidDate(vValue) Then
                lStyle.IsNumeric_Renamed = True
                lStyle.NumberType = DMLinkLibB.iDMStyle.dmStyleNumberType.dmFullDate
                Return lStyle.GetVar
            End If

        End If

        ' IsValidNumber also receives the style object, and decimal places are counted from the
        ' original text.
        If oDMLinkLib.iPublic.iParseLib.IsValidNumber(vValue, , , lStyle) Then
            lStyle.IsNumeric_Renamed = True
            lStyle.DecimalPlaces = oDMVBLib.iString.NumDecimals(vValue)
        End If

        If lStyle.IsNumeric_Renamed Then
            If vStartWithValidCurrencyValue Then
                lStyle.NumberType = DMLinkLibB.iDMStyle.dmStyleNumberType.dmCurrency
                Return lStyle.GetVar
            ElseIf vEndWithPercentageMark Then
                lStyle.NumberType = DMLinkLibB.iDMStyle.dmStyleNumberType.dmPercent
                Return lStyle.GetVar
            End If
        End If

        Return lStyle.GetVar

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit

    End Function

    ''' <summary>
    ''' Shows a message box owned by the topmost ancestor window, then gives focus back to the page
    ''' document so later keystrokes go to the page. The result is assigned before the focus call,
    ''' so a failure while focusing is logged but the user's answer is still returned.
    ''' </summary>
    Friend Function IEMsgBox(ByVal vMsg As String, Optional ByVal vButtons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal vCaption As String = "") As MsgBoxResult
        On Error GoTo block_err

        IEMsgBox = MsgBoxHelper(ParentWindowHwnd, vMsg, vButtons, vCaption)

        If ActiveDMHTMLPage Is Nothing Then Exit Function

        Call ActiveDMHTMLPage.HTMLDoc.focus()

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    ''' <summary>
    ''' Thin wrapper that forwards to mDOM.MsgBoxHelper and turns any error into a log entry and a
    ''' default result.
    ''' </summary>
    Public Function MsgBoxHelper(ByVal vHwnd As Integer, ByVal vMsg As String, Optional ByVal vButtons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal vCaption As String = "") As MsgBoxResult
        On Error GoTo block_err

        MsgBoxHelper = mDOM.MsgBoxHelper(vHwnd, vMsg, vButtons, vCaption)

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit

    End Function

    ''' <summary>
    ''' Routes a status instruction by host: dmFDSTPEXEC gets a posted window message, the three
    ''' document-manager style hosts get events, and any other source app gets nothing.
    ''' </summary>
    Friend Sub SetStatusText(ByVal vStatus As dmNavInstructions)
        On Error GoTo block_err

        Select Case gSourceApp
            Case DMLinkLibB.iLinkLibConst.dmSourceApp.dmFDSTPEXEC
                Call SetStatusTextBelreVo(vStatus)

            Case DMLinkLibB.iLinkLibConst.dmSourceApp.dmSrcDocMgr, DMLinkLibB.iLinkLibConst.dmSourceApp.dmPortfolio, DMLinkLibB.iLinkLibConst.dmSourceApp.dmWatchlist
                Call SetStatusTextDocMgr(vStatus)
            Case Else


        End Select

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    ''' <summary>
    ''' Turns an instruction into StatusTextChange text. dmNavNoneFound is shown through
    ''' NeedsToShowInfo instead, and only in table or text mode; in other modes it produces nothing.
    ''' </summary>
    Private Sub SetStatusTextDocMgr(ByVal vStatus As dmNavInstructions)
        On Error GoTo block_err

        Select Case vStatus
            Case dmNavInstructions.dmNavNone
                RaiseEvent StatusTextChange("Done")
            Case dmNavInstructions.dmNavAnalyzing
                RaiseEvent StatusTextChange("ANALYZING DOCUMENT...    Please wait...")
            Case dmNavInstructions.dmNavSearching
                RaiseEvent StatusTextChange("SEARCHING...    Please wait...")
            Case dmNavInstructions.dmNavNoneFound
                ' The current NavigationMode is read at call time, so the notice depends on the
                ' mode the caller has already set.
                If NavigationMode = dmNavigationMode.dmTable Then
                    RaiseEvent NeedsToShowInfo(SDMUtilities.Properties.Resource.NoAdditionalTableFoundMessage)
                Else
                    If NavigationMode = dmNavigationMode.dmText Then
                        RaiseEvent NeedsToShowInfo(SDMUtilities.Properties.Resource.NoAddtionalParagraphFoundMessage)
                    End If
                End If
            Case dmNavInstructions.dmNavTable

                RaiseEvent StatusTextChange("Table Mode: Use UP/DOWN ARROW to search for important tables. Use CTRL UP/DOWN to search through all tables. RIGHT ARROW will select cells")
            Case dmNavInstructions.dmNavRow

                RaiseEvent StatusTextChange("Row Mode: Use UP/DOWN ARROW to select a row, RIGHT ARROW to select cells")
            Case dmNavInstructions.dmNavCell

                RaiseEvent StatusTextChange("Cell Mode: Use UP/DOWN/LEFT/RIGHT ARROW to select a cell")
            Case dmNavInstructions.dmNavText

                RaiseEvent StatusTextChange("Paragraph Mode: Use UP/DOWN ARROW to search for important paragraphs. Hold CTRL UP/DOWN to search through all paragraphs. LEFT/RIGHT ARROW will select a value within")
            Case dmNavInstructions.dmNavMouseMove

                RaiseEvent StatusTextChange("Click a highlighted item to select or make a selection on your own")
            Case Else

        End Select

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit


    End Sub

    ''' <summary>
    ''' Posts the current mode and the instruction to the window in gKey, as the two message
    ''' parameters of the fixed message id, but only when the pair differs from the last one posted.
    ''' Example: two consecutive calls with the same mode and dmNavSearching post once.
    ''' </summary>
    Private Sub SetStatusTextBelreVo(ByVal vStatus As dmNavInstructions)
        On Error GoTo block_err

        If gNavModeLastSent = NavigationMode And gNavMsgLastSent = vStatus Then Exit Sub
        gNavModeLastSent = NavigationMode
        gNavMsgLastSent = vStatus

        Call DMUtilities.Win.PostMessage(CInt(gKey), 1149, gNavModeLastSent, gNavMsgLastSent)

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    ''' <summary>
    ''' Enters table mode and highlights a table. It switches linking on when needed, then either
    ''' reuses a table around the current selection, resumes from the page's cached LastTable, or
    ''' searches for the first table. The result is False only when the search finds no table; an
    ''' early exit for a missing page or document keeps the initial True.
    ''' </summary>
    Friend Function EnterTableMode() As Boolean

        On Error GoTo block_err

        Dim lTable As IHTMLTable
        Dim lLastTable As Boolean
        Dim lFindNextTableResult As Integer
        Dim tempCSearchObj As cSearch

        EnterTableMode = True

        If Not XLinkOnForWindow Then
            XLinkOnForWindow = True
        End If

        ' Checked again because the setter above logs errors instead of throwing, so linking may
        ' still be off.
        If Not XLinkOnForWindow Then GoTo block_exit
        If ActiveDMHTMLPage Is Nothing Then GoTo block_exit
        If ActiveDMHTMLPage.HTMLDoc Is Nothing Then
            Call IEMsgBox("Please select a file before entering Table Navigation mode.")
            GoTo block_exit
        End If

        ' When a single selected range lies inside a table, ReturnToMode highlights that table and
        ' no search is run.
        If ReturnToMode(dmNavigationMode.dmTable) Then GoTo block_exit

        NavigationMode = dmNavigationMode.dmTable
        Call ActiveDMHTMLPage.ClearLastElementIdxCache()

        If Not ActiveDMHTMLPage.CurrentHighlightedDMTRPara Is Nothing Then
            Call ActiveDMHTMLPage.RevertCurrentHighlightedDMTRPara()
        End If

        ' The active table search is captured before searching and stored as the page's
        ' RevertTableSearchObj only after a table is highlighted.
        tempCSearchObj = cUserSettings.ActiveTableSearch
        If ActiveDMHTMLPage.LastTable Is Nothing Then

            Call SetStatusText(dmNavInstructions.dmNavSearching)
            lTable = FirstTable(DMUserSettings.SearchImportantTable, DMUserSettings.SearchImportantTable,
                                Me, lFindNextTableResult, tempCSearchObj)

            ' When FirstTable reports result 1, the status is reset and the method ends with True
            ' without highlighting anything.
            If lFindNextTableResult = 1 Then
                Call SetStatusText(dmNavInstructions.dmNavNone)
                GoTo block_exit
            End If

            'Could not find next table
            If lTable Is Nothing Then
                CanNavigateNext = False
                CanNavigatePrev = False
                ' With no table found, the highlight and the selection are both cleared and both
                ' navigation directions are disabled.
                Call ActiveDMHTMLPage.HighlightDMTR2(Nothing, dmSrollIntoViewOption.dmScrollAlways, False)
                Call ActiveDMHTMLPage.SelectDMTR2()
                Call SetStatusText(dmNavInstructions.dmNavNone)
                EnterTableMode = False
                GoTo block_exit
            End If

            Call ActiveDMHTMLPage.UpdateCurrentHighlightedDMTRTable()
        Else
            lTable = ActiveDMHTMLPage.LastTable
            lLastTable = True
        End If

        ' Both paths highlight the page's NextHighlightedDMTRTable; lTable itself is only recorded
        ' as LastTable below.
        CanNavigateNext = True
        Call ActiveDMHTMLPage.ClearSelectedDMTR()
        Call ActiveDMHTMLPage.HighlightDMTR2(ActiveDMHTMLPage.NextHighlightedDMTRTable, dmSrollIntoViewOption.dmScrollAlways, True)
        ' Only the cached-table path re-runs the cached search on the page after highlighting.
        If lLastTable Then Call ActiveDMHTMLPage.SearchCachedDMTRTable()

        ActiveDMHTMLPage.LastTable = lTable
        ActiveDMHTMLPage.RevertTableSearchObj = tempCSearchObj

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    ' Return to the most recent highlight or selection state
    ' associated with the given mode.
    Friend Function ReturnToMode(
        ByVal mode As dmNavigationMode) As Boolean      ' Returns wether the return was successful.

        ' Handles only table and text modes, and only when exactly one range is selected. The
        ' enclosing table or paragraph of that selection becomes the single highlight, the
        ' selection is cleared, and the mode is set. Any other mode, a missing enclosing element
        ' or an exception gives False.
        Dim elem As IHTMLElement

        Try
            Select Case mode

                Case dmNavigationMode.dmTable, dmNavigationMode.dmText

                    'We only support selecting a single element for text mode or table mode.
                    If Not VerifyTextRange(TextRangeSelectionType.SelectedDMTR, True) Then
                        Return False
                    End If

                    Select Case mode
                        Case dmNavigationMode.dmText
                            elem = ActiveSelectedDMTextRange.ParagraphElement
                        Case dmNavigationMode.dmTable
                            elem = ActiveSelectedDMTextRange.TableElement
                        Case dmNavigationMode.dmNone
                    End Select

                    If elem Is Nothing Then Return False

                    ' The element index cache is cleared only for table mode, before the mode
                    ' change.
                    If mode = dmNavigationMode.dmTable Then Call ActiveDMHTMLPage.ClearLastElementIdxCache()
                    NavigationMode = mode

                    ' The mode is set before the selection and highlight change, so the setter's
                    ' clearing of the previous highlight happens first.
                    Call ActiveDMHTMLPage.SelectDMTR2()
                    Call ActiveDMHTMLPage.HighlightDMTR2(NewDMTextRange(Me, , elem), dmSrollIntoViewOption.dmScrollIfNotInView, True)

                    Return True

                Case Else

                    Return False
            End Select

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("Failed to return to mode: " + mode.ToString, ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Searches from the selected range for the next numeric value, forward or in reverse, and by
    ''' default stays within the same paragraph or table. On a match the highlight is cleared, the
    ''' match becomes the selection and the mode becomes cell. Returns False when there is no single
    ''' selection, no page or no match.
    ''' </summary>
    Private Function FindAndHighlightNextNumber(ByVal vReverse As Boolean,
                                                Optional ByVal vLimitToSameParagraphOrTable As Boolean = True) As Boolean
        ' Finds the next number in the specified direction and highlight it.
        On Error GoTo block_err
        If Not VerifyTextRange(TextRangeSelectionType.SelectedDMTR, True) Then Return False
        If ActiveDMHTMLPage Is Nothing Then Exit Function


        Dim lDMTR As iDMTextRange = NextNumericValue(ActiveSelectedDMTextRange.HTMLTxtRange,
                                                     Me, vReverse, False, False,
                                                     vLimitToSameParagraphOrTable)
        If lDMTR Is Nothing Then Exit Function


        Call ActiveDMHTMLPage.HighlightDMTR2(Nothing, dmSrollIntoViewOption.dmScrollAlways, False)
        Call ActiveDMHTMLPage.SelectDMTR2(lDMTR)
        NavigationMode = dmNavigationMode.dmCell

        Return True

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    ''' <summary>
    ''' Steps back one level for the current mode and returns True whenever the mode was table, row,
    ''' column, text or cell; in none mode, or without a page, it returns False. Table-like modes
    ''' first return to a different previous highlight; otherwise row and column go up to the table,
    ''' and table goes to none mode.
    ''' </summary>
    Public Function Esc_Press() As Boolean
        On Error GoTo block_err

        If ActiveDMHTMLPage Is Nothing Then GoTo block_exit

        Select Case NavigationMode
            Case dmNavigationMode.dmRow, dmNavigationMode.dmColumn, dmNavigationMode.dmTable
                Esc_Press = True
                If Not ActiveDMHTMLPage.PrevHighlightedDMTR Is Nothing Then
                    If Not ActiveDMHTMLPage.PrevHighlightedDMTR Is ActiveDMHTMLPage.HighlightedDMTR Then
                        'return to prev
                        Call ActiveDMHTMLPage.HighlightDMTR2(ActiveDMHTMLPage.PrevHighlightedDMTR, dmSrollIntoViewOption.dmScrollAlways, True)
                        Call ActiveDMHTMLPage.SearchCachedDMTRTable()
                        ' Assigning the mode to itself runs the setter again: it clears
                        ' PrevHighlightedDMTR, reposts the status and raises NavigationModeChange.
                        NavigationMode = NavigationMode
                        GoTo block_exit
                    End If
                End If

                If NavigationMode = dmNavigationMode.dmRow OrElse NavigationMode = dmNavigationMode.dmColumn Then
                    Dim lNavMode As dmNavigationMode = NavigationMode
                    ' Reached only when the previous highlight equals the current one; nothing
                    ' changes, and the result stays True.
                    If Not ActiveDMHTMLPage.PrevHighlightedDMTR Is Nothing Then GoTo block_exit
                    Dim lTable As IHTMLTable = ActiveDMHTMLPage.HighlightedDMTR.TableElement
                    If lTable Is Nothing Then GoTo block_exit
                    NavigationMode = dmNavigationMode.dmTable
                    ActiveDMHTMLPage.HighlightDMTR2(NewDMTextRange(Me, , lTable), dmSrollIntoViewOption.dmScrollAlways, True)
                    ActiveDMHTMLPage.SearchCachedDMTRTable()
                    ' Usage is logged with the mode being left, captured before the switch to
                    ' table mode.
                    LogUsage("Esc_PressExitMode", EventSource.KeyBoard, lNavMode)
                Else
                    EnterNoneMode()
                    LogUsage("Esc_PressExitMode", EventSource.KeyBoard, dmNavigationMode.dmTable)
                End If

            Case dmNavigationMode.dmText
                Esc_Press = True

                Dim Paragraph As IHTMLElement

                ' AndAlso keeps VerifyTextRange from running, and logging, when nothing is
                ' selected.
                If Not ActiveDMHTMLPage.SelectedDMTR Is Nothing AndAlso _
                   VerifyTextRange(TextRangeSelectionType.SelectedDMTR, True) Then
                    'return to Paragraph Highlight
                    Paragraph = ActiveSelectedDMTextRange.ParagraphElement
                    Call ActiveDMHTMLPage.SelectDMTR2()

                    ' A selection with no enclosing paragraph clears to none mode instead of
                    ' highlighting anything.
                    If Paragraph Is Nothing Then
                        'If we escape from selection, we must have clicked on a table cell
                        ' or something.
                        NavigationMode = dmNavigationMode.dmNone
                        GoTo block_exit
                    End If

                    Call ActiveDMHTMLPage.HighlightDMTR2(NewDMTextRange(Me, , Paragraph), dmSrollIntoViewOption.dmScrollIfNotInView, False)
                    Call ActiveDMHTMLPage.SearchCachedDMTRPara()
                    NavigationMode = dmNavigationMode.dmText
                Else
                    ' When a previous highlight exists but equals the current one, neither branch
                    ' acts, and the key still counts as handled.
                    If Not ActiveDMHTMLPage.PrevHighlightedDMTR Is Nothing Then
                        If Not ActiveDMHTMLPage.PrevHighlightedDMTR Is ActiveDMHTMLPage.HighlightedDMTR Then
                            'return to prevHighlight()
                            Call ActiveDMHTMLPage.HighlightDMTR2(ActiveDMHTMLPage.PrevHighlightedDMTR, dmSrollIntoViewOption.dmScrollAlways, False)
                            Call ActiveDMHTMLPage.SearchCachedDMTRPara()
                            NavigationMode = NavigationMode
                            GoTo block_exit
                        End If
                    Else
                        EnterNoneMode()
                        LogUsage("Esc_PressExitMode", EventSource.KeyBoard, dmNavigationMode.dmText)
                    End If
                End If

            Case dmNavigationMode.dmCell
                Esc_Press = True

                'return to Cell highlight or selection
                If Not ReturnToMode(dmNavigationMode.dmTable) Then
                    If Not ReturnToMode(dmNavigationMode.dmText) Then
                        ActiveDMHTMLPage.ClearHighlightedDMTR()
                        ActiveDMHTMLPage.ClearSelectedDMTR()
                        NavigationMode = dmNavigationMode.dmNone
                    End If
                End If
                LogUsage("Esc_PressExitMode", EventSource.KeyBoard, dmNavigationMode.dmCell)
        End Select

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    ''' <summary>
    ''' Moves the highlight to the next table after the highlighted one. It acts only when there is
    ''' no pending previous highlight and the highlight lies in a table. On success both directions
    ''' are enabled and the mode is set to 1, whose status replaces the searching text; otherwise
    ''' forward navigation is disabled and a not-found notice is raised.
    ''' </summary>
    Public Sub NavigateNextTable(ByVal vSearchKeyWords As Boolean)
        On Error GoTo block_err
        Call SetStatusText(dmNavInstructions.dmNavSearching)
        If Not ActiveDMHTMLPage Is Nothing AndAlso ActiveDMHTMLPage.PrevHighlightedDMTR Is Nothing Then
            Dim lNextTable As IHTMLTable
            Dim tempSearchKeyWordObj As cSearch = cUserSettings.ActiveTableSearch
            If Not ActiveDMHTMLPage.HighlightedDMTR Is Nothing Then
                If Not ActiveDMHTMLPage.HighlightedDMTR.TableElement() Is Nothing Then
                    ' NextTable receives the negation of vSearchKeyWords, together with the active
                    ' table search captured just above.
                    lNextTable = NextTable(ActiveDMHTMLPage.HighlightedDMTR.TableElement(), Not vSearchKeyWords,
                                       Me, tempSearchKeyWordObj)
                    If Not lNextTable Is Nothing Then
                        Call ActiveDMHTMLPage.HighlightDMTR2(ActiveDMHTMLPage.NextHighlightedDMTRTable, dmSrollIntoViewOption.dmScrollAlways, True)
                        ActiveDMHTMLPage.RevertTableSearchObj = tempSearchKeyWordObj
                        Call ActiveDMHTMLPage.UpdateCurrentHighlightedDMTRTable()
                        ActiveDMHTMLPage.LastTable = lNextTable
                        CanNavigateNext = True
                        CanNavigatePrev = True
                        NavigationMode = 1

                        GoTo block_exit
                    End If
                End If
            End If
        End If

        CanNavigateNext = False

        Call SetStatusText(dmNavInstructions.dmNavNoneFound)

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    ''' <summary>
    ''' Mirror of NavigateNextTable. It reads HighlightedDMTR.TableElement without checking either
    ''' for Nothing, and unlike the forward method it leaves RevertTableSearchObj unchanged; the
    ''' captured search object is only passed to PrevTable.
    ''' </summary>
    Public Sub NavigatePrevTable(ByVal vSearchKeyWords As Boolean)
        On Error GoTo block_err
        Call SetStatusText(dmNavInstructions.dmNavSearching)
        If Not ActiveDMHTMLPage Is Nothing AndAlso ActiveDMHTMLPage.PrevHighlightedDMTR Is Nothing Then
            Dim lPrevTable As IHTMLTable
            Dim tempSearchKeyWordObj As cSearch = cUserSettings.ActiveTableSearch
            lPrevTable = PrevTable(ActiveDMHTMLPage.HighlightedDMTR.TableElement(), Not vSearchKeyWords,
                                   Me, tempSearchKeyWordObj)
            If Not lPrevTable Is Nothing Then
                Call ActiveDMHTMLPage.HighlightDMTR2(ActiveDMHTMLPage.NextHighlightedDMTRTable, dmSrollIntoViewOption.dmScrollAlways, True)
                Call ActiveDMHTMLPage.UpdateCurrentHighlightedDMTRTable()
                ActiveDMHTMLPage.LastTable = lPrevTable
                CanNavigateNext = True
                CanNavigatePrev = True
                NavigationMode = 1

                GoTo block_exit
            End If
        End If

        CanNavigatePrev = False

        Call SetStatusText(dmNavInstructions.dmNavNoneFound)

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    ''' <summary>
    ''' Moves the paragraph highlight forward. It requires a single highlighted range, no selection
    ''' and no pending previous highlight. On success it records the paragraph, enables both
    ''' directions and sets mode 4; otherwise it disables forward navigation and raises a not-found
    ''' notice.
    ''' </summary>
    Public Sub NavigateNextParagrah(ByVal vSearchKeyWords As Boolean)
        On Error GoTo block_err

        If Not VerifyTextRange(TextRangeSelectionType.HighlightedDMTR, True) Then Exit Sub
        If Not ActiveDMHTMLPage.SelectedDMTR Is Nothing Then Exit Sub
        If Not ActiveDMHTMLPage.PrevHighlightedDMTR Is Nothing Then Exit Sub

        Call SetStatusText(dmNavInstructions.dmNavSearching)

        '---revert
        Dim lNextParag As IHTMLElement
        ' Captured before the search and stored as RevertParaSearchObj only when a paragraph is
        ' found; NextParagraph itself is not given this object.
        Dim tempSearchKeyWordObj As cSearch = cUserSettings.ActiveParagraphSearch

        lNextParag = NextParagraph(ActiveHighlightedDMTextRange.ParagraphElement(), Not vSearchKeyWords,
                                   Me)
        If Not lNextParag Is Nothing Then
            Call ActiveDMHTMLPage.HighlightDMTR2(ActiveDMHTMLPage.NextHighlightedDMTRPara, dmSrollIntoViewOption.dmScrollAlways, False)
            ActiveDMHTMLPage.RevertParaSearchObj = tempSearchKeyWordObj
            Call ActiveDMHTMLPage.UpdateCurrentHighlightedDMTRPara()
            ActiveDMHTMLPage.LastParagraph = lNextParag
            CanNavigateNext = True
            CanNavigatePrev = True
            NavigationMode = 4

            GoTo block_exit
        End If

        CanNavigateNext = False

        Call SetStatusText(dmNavInstructions.dmNavNoneFound)

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    ''' <summary>
    ''' Backward counterpart; here the active paragraph search is read after the search succeeds
    ''' rather than captured before it.
    ''' </summary>
    Public Sub NavigatePrevParagraph(ByVal vSearchKeyWords As Boolean)
        On Error GoTo block_err

        If Not VerifyTextRange(TextRangeSelectionType.HighlightedDMTR, True) Then Exit Sub
        If Not ActiveDMHTMLPage.SelectedDMTR Is Nothing Then Exit Sub
        If Not ActiveDMHTMLPage.PrevHighlightedDMTR Is Nothing Then Exit Sub

        Call SetStatusText(dmNavInstructions.dmNavSearching)

        '---revert
        Dim lPrevPara As IHTMLElement
        lPrevPara = PrevParagraph(ActiveHighlightedDMTextRange.ParagraphElement(), Not vSearchKeyWords,
                                  Me)
        If Not lPrevPara Is Nothing Then
            Call ActiveDMHTMLPage.HighlightDMTR2(ActiveDMHTMLPage.NextHighlightedDMTRPara, dmSrollIntoViewOption.dmScrollAlways, False)
            ActiveDMHTMLPage.RevertParaSearchObj = cUserSettings.ActiveParagraphSearch
            Call ActiveDMHTMLPage.UpdateCurrentHighlightedDMTRPara()
            ActiveDMHTMLPage.LastParagraph = lPrevPara
            CanNavigateNext = True
            CanNavigatePrev = True
            NavigationMode = 4

            GoTo block_exit
        End If

        CanNavigatePrev = False

        Call SetStatusText(dmNavInstructions.dmNavNoneFound)

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    'There can only be one or zero selections when not in Paragraph mode or Table mode.
    Private Function ValidateSelectionAccordingToState(ByVal mode As dmNavigationMode) As Boolean

        ' Maps each mode to the range shape it needs before an arrow key is handled: cell mode
        ' needs one selected range; table, row and text need one highlighted range; column mode
        ' needs a highlight that is not a single range, as built by EnterColumnModeFromCell. An
        ' unknown mode is logged and rejected.
        Select Case mode

            Case dmNavigationMode.dmNone
                Return True

            Case dmNavigationMode.dmCell
                'We only support cell mode for single selections at once.
                Return VerifyTextRange(TextRangeSelectionType.SelectedDMTR, True)

            Case dmNavigationMode.dmTable,
                 dmNavigationMode.dmRow,
                 dmNavigationMode.dmText
                'At these levels we only support a single highlight.
                Return VerifyTextRange(TextRangeSelectionType.HighlightedDMTR, True)
            Case dmNavigationMode.dmColumn
                Return VerifyTextRange(TextRangeSelectionType.HighlightedDMTR, False)
            Case Else
                EvtaTra.Utilities.Logger.LogWarning("Invalid navigation mode passed in.")
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Right arrow by mode. Table and row move into cell mode on the first cell, unless Ctrl is
    ''' held or a previous highlight is pending. Cell moves to the next cell, or to the next number
    ''' when no cell is to the right. Text selects the first numeric value in the highlighted
    ''' paragraph, or the next one after the highlighted range.
    ''' </summary>
    Friend Function RightArrow_Press(Optional ByVal vCtrl As Boolean = False) As Boolean
        On Error GoTo block_err

        Dim lDMTR As iDMTextRange = Nothing

        Select Case NavigationMode
            Case dmNavigationMode.dmTable
                If vCtrl Then Return True

                If Not ActiveDMHTMLPage.PrevHighlightedDMTR Is Nothing Then Exit Function

                EnterCellMode(ActiveDMHTMLPage.HighlightedDMTR.TableElement)

                LogUsage("RightArrow_PressHTML", EventSource.KeyBoard, dmNavigationMode.dmTable)

            Case dmNavigationMode.dmRow
                If vCtrl Then Return True

                If Not ActiveDMHTMLPage.PrevHighlightedDMTR Is Nothing Then Exit Function

                EnterCellMode(Nothing, ActiveHighlightedDMTextRange.RowElement)

                LogUsage("RightArrow_PressHTML", EventSource.KeyBoard, dmNavigationMode.dmRow)

            Case dmNavigationMode.dmCell
                RightArrow_Press = True

                ' CellRight returns the neighbouring cell and fills lDMTR with its contents
                ' through the last argument; vCtrl is passed through unchanged.
                If CellRight(ActiveSelectedDMTextRange.CellElement, Me, vCtrl, lDMTR) Is Nothing Then
                    If FindAndHighlightNextNumber(False) Then
                        LogUsage("RightArrow_PressHTML", EventSource.KeyBoard, dmNavigationMode.dmCell)
                        Exit Function
                    End If

                    RightArrow_Press = True
                    GoTo block_exit
                End If

                If lDMTR Is Nothing Then
                    RightArrow_Press = True
                    GoTo block_exit
                End If

                ' A cell with empty text is never selected; the key still counts as handled and
                ' the current selection stays.
                If lDMTR.InnerText = "" Then
                    RightArrow_Press = True
                    GoTo block_exit
                Else
                    ActiveDMHTMLPage.SelectDMTR2(lDMTR)
                    NavigationMode = dmNavigationMode.dmCell
                    LogUsage("RightArrow_PressHTML", EventSource.KeyBoard, dmNavigationMode.dmCell)
                End If

            Case dmNavigationMode.dmText
                If vCtrl Then GoTo block_exit

                RightArrow_Press = True
                Dim lParagElem As IHTMLElement
                If ActiveDMHTMLPage.SelectedDMTR Is Nothing Then
                    lParagElem = ActiveHighlightedDMTextRange.ParagraphElement
                    If lParagElem Is Nothing Then
                        RightArrow_Press = True
                        GoTo block_exit
                    Else
                        lDMTR = FirstNumericValue(lParagElem, Me, False)
                    End If
                Else
                    ' With a selection present, the search starts from the highlighted range, not
                    ' from the selection.
                    lDMTR = NextNumericValue(ActiveHighlightedDMTextRange.HTMLTxtRange, Me, False, False, False, False)
                End If

                If lDMTR Is Nothing Then
                    RightArrow_Press = True
                    GoTo block_exit
                Else
                    ' The paragraph highlight is cleared before the number is selected, and the
                    ' mode becomes cell.
                    ActiveDMHTMLPage.HighlightDMTR2(Nothing, dmSrollIntoViewOption.dmScrollAlways, False)
                    ActiveDMHTMLPage.SelectDMTR2(lDMTR)
                    NavigationMode = dmNavigationMode.dmCell
                    LogUsage("RightArrow_PressHTML", EventSource.KeyBoard, dmNavigationMode.dmText)
                End If
        End Select

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit

    End Function

    ''' <summary>
    ''' Left arrow mirrors the right-arrow handling for cell and text modes, searching in reverse.
    ''' Unlike the right-arrow text branch, the highlight is not cleared before the number is
    ''' selected. None, row and table modes do nothing and return False.
    ''' </summary>
    Friend Function LeftArrow_Press(Optional ByVal vCtrl As Boolean = False) As Boolean
        On Error GoTo block_err

        Dim lDMTR As iDMTextRange = Nothing

        Select Case NavigationMode
            Case dmNavigationMode.dmCell
                LeftArrow_Press = True

                ' At the left edge of a row, a reverse number search limited to the same paragraph
                ' or table takes over, and the key counts as handled whether or not it finds
                ' anything.
                If CellLeft(ActiveSelectedDMTextRange.CellElement, Me, vCtrl, lDMTR) Is Nothing Then
                    If FindAndHighlightNextNumber(True, True) Then
                        LogUsage("LeftArrow_PressHTML", EventSource.KeyBoard, dmNavigationMode.dmCell)
                    End If
                    Exit Function
                End If

                If Not lDMTR Is Nothing Then
                    If lDMTR.InnerText = "" Then
                        Exit Function
                    End If

                    ActiveDMHTMLPage.SelectDMTR2(lDMTR)
                    NavigationMode = dmNavigationMode.dmCell
                    LogUsage("LeftArrow_PressHTML", EventSource.KeyBoard, dmNavigationMode.dmCell)
                End If
            Case dmNavigationMode.dmText
                If vCtrl Then GoTo block_exit

                LeftArrow_Press = True
                Dim lParagElem As IHTMLElement
                If ActiveDMHTMLPage.SelectedDMTR Is Nothing Then
                    lParagElem = ActiveHighlightedDMTextRange.ParagraphElement
                    If lParagElem Is Nothing Then
                        Exit Function
                    Else
                        lDMTR = FirstNumericValue(lParagElem, Me, True)
                    End If
                Else
                    lDMTR = NextNumericValue(ActiveHighlightedDMTextRange.HTMLTxtRange, Me, True, False, False, False)
                End If


                If lDMTR Is Nothing Then
                    Exit Function
                Else
                    ActiveDMHTMLPage.SelectDMTR2(lDMTR)
                    NavigationMode = dmNavigationMode.dmCell
                    LogUsage("LeftArrow_PressHTML", EventSource.KeyBoard, dmNavigationMode.dmText)
                End If

            Case dmNavigationMode.dmNone

            Case dmNavigationMode.dmRow

            Case dmNavigationMode.dmTable

        End Select

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    ''' <summary>
    ''' Entry point for arrow keys, identified by their virtual key codes. It returns True only when
    ''' the mode is not none, the ranges match the mode's required shape, and the chosen handler
    ''' reports the key as handled; any other key gives False.
    ''' </summary>
    Public Function Navigate(ByVal vParam As Integer, ByVal vCtrl As Boolean) As Boolean

        On Error GoTo block_err

        If NavigationMode = dmNavigationMode.dmNone Then GoTo block_exit


        If Not ValidateSelectionAccordingToState(NavigationMode) Then Return False

        Select Case vParam
            Case 38 ' Up arrow
                If Not UpArrow_Press(vCtrl) Then Exit Function

            Case 40 ' Down arrow
                If Not DownArrow_Press(vCtrl) Then Exit Function

            Case 39 ' Right arrow
                If Not RightArrow_Press(vCtrl) Then Exit Function

            Case 37 ' Left arrow
                If Not LeftArrow_Press(vCtrl) Then Exit Function

            Case Else
                Exit Function
        End Select

        Return True

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function


    ' Sets the BHO to Row mode (selecting the row of the input cell).
    ' Returns true on success.
    Friend Function EnterRowModeFromCell(ByVal vCell As IHTMLTableCell) As Boolean
        ' The enclosing row of the cell becomes the single highlight, and any selection is
        ' cleared. The mode is set between those two steps, so the setter's clearing of the
        ' previous highlight runs before the row is highlighted.
        On Error GoTo block_err

        If ActiveDMHTMLPage Is Nothing OrElse vCell Is Nothing Then Exit Function

        ActiveDMHTMLPage.ClearLastElementIdxCache()

        Dim lRow As IHTMLTableRow = RelevantElement(vCell, dmRelevantHTMLTags.dmTableRowsOnly)

        If lRow Is Nothing Then Exit Function

        ActiveDMHTMLPage.SelectDMTR2()
        NavigationMode = dmNavigationMode.dmRow
        ActiveDMHTMLPage.HighlightDMTR2(NewDMTextRange(Me, , lRow), dmSrollIntoViewOption.dmScrollIfNotInView, True)

        Return True

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    ' Selects all cells within the column of the cell indicated.
    ' Returns true on success.
    Friend Function EnterColumnModeFromCell(ByVal startingTextRange As iDMTextRange) As Boolean


        ' Builds the column around the starting cell as an ordered collection: walking down
        ' appends each cell and walking up inserts each one at the front, so the result runs top
        ' to bottom. Example: starting in row 3 of a five-row column gives [3, 4, 5] after the
        ' downward walk and [1, 2, 3, 4, 5] after the upward one.
        Try
            If startingTextRange Is Nothing Then Return False

            ActiveDMHTMLPage.ClearLastElementIdxCache()

            Dim columnCollection As New TextRangeCollection(Me)

            Dim startingTextRangeContent = CellContents(Me, startingTextRange.CellElement, True)

            columnCollection.Add(startingTextRangeContent)

            Dim tempDownCell As IHTMLTableCell = startingTextRange.CellElement
            Dim tempDownTextRange As iDMTextRange
            Do
                ' CellDown returns the next cell and fills tempDownTextRange with its contents
                ' through the last argument; Nothing ends the walk.
                tempDownCell = CellDown(tempDownCell, Me, False, tempDownTextRange)
                If tempDownCell IsNot Nothing Then
                    columnCollection.Add(CType(tempDownTextRange, ITextRange))
                End If
            Loop While tempDownCell IsNot Nothing

            Dim tempUpCell As IHTMLTableCell = startingTextRange.CellElement
            Dim tempUpTextRange As iDMTextRange
            Do
                tempUpCell = CellUp(tempUpCell, Me, False, tempUpTextRange)
                If tempUpCell IsNot Nothing Then
                    columnCollection.Insert(0, CType(tempUpTextRange, ITextRange))
                End If
            Loop While tempUpCell IsNot Nothing

            ' A one-cell column fails here; by then the element index cache has already been
            ' cleared, but nothing else has changed.
            If columnCollection.Count <= 1 Then Return False

            ActiveDMHTMLPage.SelectDMTR2()
            NavigationMode = dmNavigationMode.dmColumn
            ' The highlight becomes a multi-range collection, which is the shape
            ' ValidateSelectionAccordingToState requires in column mode.
            ActiveDMHTMLPage.HighlightDMTR2(columnCollection, dmSrollIntoViewOption.dmScrollIfNotInView, False)

            Return True
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return False
        End Try

    End Function


    ' Set cell mode with the first cell of the given table at the highlight
    Friend Sub EnterCellMode(Optional ByVal vTable As IHTMLTable = Nothing, Optional ByVal vRow As IHTMLTableRow = Nothing)
        ' FirstCell picks the starting cell from the table or the row, whichever is supplied; when
        ' none is found, the mode does not change.
        Try

            Dim cell As IHTMLTableCell = FirstCell(vTable, vRow, True)

            If cell Is Nothing Then Exit Sub

            EnterCellMode(cell)

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the highlight, selects the whole contents of the given cell, scrolling it into view
    ''' when needed, and switches to cell mode.
    ''' </summary>
    Private Sub EnterCellMode(cell As IHTMLTableCell)

        Try
            If cell Is Nothing Then Exit Sub

            ActiveDMHTMLPage.ClearLastElementIdxCache()
            ActiveDMHTMLPage.HighlightDMTR2(Nothing, dmSrollIntoViewOption.dmScrollAlways, False)
            ActiveDMHTMLPage.SelectDMTR2(CellContents(Me, cell, True), dmSrollIntoViewOption.dmScrollIfNotInView, True)
            NavigationMode = dmNavigationMode.dmCell
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Clears the highlight but leaves any existing selection, then switches to cell mode.
    ''' </summary>
    Public Sub EnterFreeSelectCellMode()
        On Error GoTo block_err
        If ActiveDMHTMLPage Is Nothing Then Exit Sub

        ActiveDMHTMLPage.HighlightDMTR2(Nothing, dmSrollIntoViewOption.dmScrollAlways, False)
        NavigationMode = dmNavigationMode.dmCell

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    ''' <summary>
    ''' Installs the keyboard hook once, on the page window found as the "Internet Explorer_Server"
    ''' child of this window. Nothing happens for dmFDSTPEXEC, without a browser or
    ''' window-enumeration helper, when the page window is missing, or when a hook window is already
    ''' recorded.
    ''' </summary>
    Private Sub EnsureLoaded()
        On Error GoTo block_err
        Dim lPageHwnd As IntPtr

        If gSourceApp = iLinkLibConst.dmSourceApp.dmFDSTPEXEC OrElse gIE Is Nothing OrElse oDMVBLib Is Nothing OrElse oDMVBLib.iWinEnum Is Nothing Then Exit Sub

        'find page hwnd
        lPageHwnd = oDMVBLib.iWinEnum.FindChildWindow(Me.WindowHwnd, "Internet Explorer_Server")
        If lPageHwnd.Equals(IntPtr.Zero) Then Exit Sub
        If gHotKeyHwnd <> 0 Then Exit Sub 'already load.

        Call SetHotkeyHook(lPageHwnd)
block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    ''' <summary>
    ''' Rebuilds the page model after a navigation. First it drops the active page's cached
    ''' paragraph, table, highlight, selection and search data. A missing document or a 404 page
    ''' clears both page models and sets none mode. Otherwise a new top page is built when the
    ''' structure changed or linking is on with a loaded active page. The top page then becomes
    ''' active unless it is a frameset.
    ''' </summary>
    Private Sub RunNavigateEvent()
        On Error GoTo block_err

        Dim lTopHTMLDoc As HTMLDocument
        Dim lPageChanged As Boolean

        If Not ActiveDMHTMLPage Is Nothing Then
            ActiveDMHTMLPage.LastParagraph = Nothing
            ActiveDMHTMLPage.LastTable = Nothing
            ActiveDMHTMLPage.HighlightedDMTR = Nothing
            ActiveDMHTMLPage.SelectedDMTR = Nothing
            ActiveDMHTMLPage.ReleaseKeyWordSearchCache()
            ActiveDMHTMLPage.ResetSearchTermTxtRangeCollection()
        End If

        If Not gIE.Document Is Nothing Then
            lTopHTMLDoc = gIE.Document
        End If

        ' Or evaluates both sides; Is404URL returns False for a Nothing document, so a missing
        ' document is still caught by the first test.
        If lTopHTMLDoc Is Nothing Or Is404URL(lTopHTMLDoc) Then
            TopDMHTMLPage = Nothing
            Me.ActiveDMHTMLPage = Nothing
            Me.NavigationMode = dmNavigationMode.dmNone
        Else

            ' With linking on and an active page that has a document, a rebuild is forced even if
            ' PageStructureChanged would report no change.
            If XLinkOnForWindow And (Not ActiveDMHTMLPage Is Nothing) AndAlso (Not ActiveDMHTMLPage.HTMLDoc Is Nothing) Then
                lPageChanged = True
            End If

            ' An unchanged structure without a forced rebuild keeps the existing models, with only
            ' the caches cleared above.
            If Not PageStructureChanged(lTopHTMLDoc) AndAlso Not lPageChanged Then
                Exit Sub
            End If

            TopDMHTMLPage = New cDMHTMLPage
            TopDMHTMLPage.DMBHO = Me

            ' The old page's highlights are cleared only when the rebuild was not forced.
            If Not lPageChanged And Not ActiveDMHTMLPage Is Nothing Then
                ActiveDMHTMLPage.ClearSelectionAndHighlights()
            End If
            ' Clearing the active page through the setter saves the outgoing page's markup before
            ' the document is attached to the new top page.
            ActiveDMHTMLPage = Nothing

            TopDMHTMLPage.HTMLDoc = lTopHTMLDoc
        End If

        If TopDMHTMLPage Is Nothing Then Exit Sub

        If TopDMHTMLPage.IsFramesetPage Then
            Me.ActiveDMHTMLPage = Nothing
        Else
            ActiveDMHTMLPage = TopDMHTMLPage
        End If

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit

    End Sub

    ''' <summary>
    ''' Asks the link library whether the document's unencoded URL is a 404 page; without the
    ''' library or a document the answer is False.
    ''' </summary>
    Private Function Is404URL(ByVal vDoc As HTMLDocument) As Boolean
        On Error GoTo block_err

        If oDMLinkLib Is Nothing OrElse oDMLinkLib.iLocation Is Nothing Then Exit Function
        If vDoc Is Nothing Then Return Nothing

        Return oDMLinkLib.iLocation.Is404URL(oDMLinkLib.iLocation.GetURLUnencoded(vDoc))

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    ''' <summary>
    ''' Public entry point for RunNavigateEvent; errors are logged rather than passed to the caller.
    ''' </summary>
    Public Sub NavigateEvent()
        On Error GoTo block_err
        Call RunNavigateEvent()

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    Private Sub RefreshEvent()
        On Error GoTo block_err
        Call RunNavigateEvent()

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    ''' <summary>
    ''' Reports whether the browser's document differs from the modelled one. Any missing model or
    ''' document means True. Otherwise the top document must be the same object, still at the same
    ''' URL, and still at the page's original URL. Without frames that is enough; with frames, a
    ''' temporary page built on the new document must have the same frame count and, frame by frame,
    ''' the same document objects and URLs. Without the link library, and when every check passes,
    ''' the result is False.
    ''' </summary>
    Private Function PageStructureChanged(ByVal vTopHDoc As HTMLDocument) As Boolean
        On Error GoTo block_err

        Dim lBHOTtmpDMPage As cDMHTMLPage
        Dim lIdx As Integer
        Dim lBHOFrmHDoc As HTMLDocument
        Dim lTtmpFrmHDoc As HTMLDocument

        If vTopHDoc Is Nothing Then Return True
        If TopDMHTMLPage Is Nothing Then Return True
        If TopDMHTMLPage.HTMLDoc Is Nothing Then Return True

        If ActiveDMHTMLPage Is Nothing Then Return True
        If ActiveDMHTMLPage.HTMLDoc Is Nothing Then Return True

        If oDMLinkLib Is Nothing OrElse _
           oDMLinkLib.iLocation Is Nothing Then
            Exit Function
        End If

        ' A different document object counts as a change without any URL comparison.
        If TopDMHTMLPage.HTMLDoc Is vTopHDoc Then
            If Not DMLinkLibB.iLocation.URLsMatch(oDMLinkLib.iLocation.GetURLUnencoded(TopDMHTMLPage.HTMLDoc), oDMLinkLib.iLocation.GetURLUnencoded(vTopHDoc)) Then
                Return True
            End If

            If Not DMLinkLibB.iLocation.URLsMatch(oDMLinkLib.iLocation.GetURLUnencoded(TopDMHTMLPage.HTMLDoc), TopDMHTMLPage.OrigURL) Then
                Return True
            End If

            If TopDMHTMLPage.DMFrames.Count = 0 Then
                Exit Function
            End If
        Else
            Return True
        End If


        ' The temporary page exists only so its frame list can be compared with the modelled one.
        lBHOTtmpDMPage = New cDMHTMLPage

        lBHOTtmpDMPage.DMBHO = Me

        lBHOTtmpDMPage.HTMLDoc = vTopHDoc

        If lBHOTtmpDMPage.DMFrames.Count <> TopDMHTMLPage.DMFrames.Count Then Return True
        ' Frames are compared by position using 1-based indexes, so a reordered frame list counts
        ' as a change.
        For lIdx = 1 To TopDMHTMLPage.DMFrames.Count
            lBHOFrmHDoc = TopDMHTMLPage.DMFrames.Item(lIdx).HTMLDoc
            lTtmpFrmHDoc = lBHOTtmpDMPage.DMFrames.Item(lIdx).HTMLDoc
            If lBHOFrmHDoc Is Nothing Or lTtmpFrmHDoc Is Nothing Then Return True
            If Not lBHOFrmHDoc Is lTtmpFrmHDoc Then Return True
            If Not DMLinkLibB.iLocation.URLsMatch(oDMLinkLib.iLocation.GetURLUnencoded(lBHOFrmHDoc), oDMLinkLib.iLocation.GetURLUnencoded(lTtmpFrmHDoc)) Then
                Return True
            End If
            If Not DMLinkLibB.iLocation.URLsMatch(oDMLinkLib.iLocation.GetURLUnencoded(lBHOFrmHDoc), CStr(TopDMHTMLPage.DMFrames.Item(lIdx).OrigURL)) Then
                Return True
            End If
        Next lIdx


block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)

        Resume block_exit
    End Function

    ''' <summary>
    ''' Fills the user name and serial into a document URL for FDSTP source apps when both values
    ''' are non-empty. Example: with user "u1" and serial "42", a query "?u=" followed by the user
    ''' token and "&amp;s=" followed by the serial token becomes "?u=u1&amp;s=42". In every other
    ''' case, and on error, the URL comes back unchanged.
    ''' </summary>
    Private Function ShowFdsUserInfo(ByVal vUrl As String) As String
        On Error GoTo block_err

        ShowFdsUserInfo = vUrl
        If oDMLinkLib Is Nothing OrElse oDMLinkLib.iPublic Is Nothing Then Exit Function

        If oDMLinkLib.iPublic.IsFdstpSourceApp(Me.SourceApp) And _
           FdsUsername <> "" And FdsSerial <> "" Then
            ShowFdsUserInfo = oDMVBLib.iString.QuickReplace(ShowFdsUserInfo, "=" & gcUsernamePlaceholder, "=" & FdsUsername)
            ShowFdsUserInfo = oDMVBLib.iString.QuickReplace(ShowFdsUserInfo, "=" & gcSerialPlaceholder, "=" & FdsSerial)
        End If

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    ''' <summary>
    ''' Locates a stored source on the current page and makes it the selection. Linking is forced on
    ''' first. On failure a message for the locate result is shown, but only when prompting is
    ''' allowed and the link library provides the messages. On success the range is selected with
    ''' scrolling and the mode becomes cell; the locate result is returned in both cases.
    ''' </summary>
    Private Function SelectSource(ByVal vSource As iSource, _
                                  Optional ByVal vOKToPrompt As Boolean = True, _
                                  Optional ByVal vOKToUseCache As Boolean = False) _
                                  As dmLocateResult
        On Error GoTo block_err
        Dim lSrcDMTR As iDMTextRange

        XLinkOnForWindow = True

        SelectSource = LocateSourceDMTR(vSource, lSrcDMTR, vOKToPrompt, vOKToUseCache)

        If lSrcDMTR Is Nothing Then 'Draw error message...
            If Not oDMLinkLib Is Nothing AndAlso _
               Not oDMLinkLib.iConst Is Nothing AndAlso vOKToPrompt Then
                Call IEMsgBox(oDMLinkLib.iConst.LocateResultMsg(SelectSource))
            End If
            GoTo block_exit
        End If

        ' When no page is active, for example on a frameset page, the page that owns the located
        ' range's document is made active.
        If ActiveDMHTMLPage Is Nothing Then
            ActiveDMHTMLPage = MyDMPage(lSrcDMTR.Document)
        End If

        If ActiveDMHTMLPage Is Nothing Then GoTo block_exit

        Call ActiveDMHTMLPage.SelectDMTR2(lSrcDMTR, dmSrollIntoViewOption.dmScrollAlways, True)

        NavigationMode = dmNavigationMode.dmCell

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    ''' <summary>
    ''' Parses a source from XML and selects it, allowing prompts and not using the cache unless the
    ''' user agrees; a zero file size is only logged.
    ''' </summary>
    Public Function ViewSource(ByVal vSourceInfo As String) As dmLocateResult
        On Error GoTo block_err

        Dim lSource As iSource

        lSource = oDMLinkLib.iPublic.NewSourceFromXML(vSourceInfo)

        If lSource.DocDefn.FileSize = 0 Then
            EvtaTra.Utilities.Logger.LogInfo("DocDefn.FileSize = 0!!!")
        End If

        ViewSource = SelectSource(lSource, True, False)

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    ''' <summary>
    ''' Takes the same path as ViewSource: parse the XML, log a zero file size, then call
    ''' SelectSource with prompting allowed.
    ''' </summary>
    Public Function EditSource(ByVal vSourceInfo As String) As dmLocateResult
        On Error GoTo block_err

        Dim lSource As iSource

        lSource = oDMLinkLib.iPublic.NewSourceFromXML(vSourceInfo)

        If lSource.DocDefn.FileSize = 0 Then
            EvtaTra.Utilities.Logger.LogInfo("DocDefn.FileSize = 0!!!")
        End If

        EditSource = SelectSource(lSource, True, False)

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    Private Function LocateSourceDMTR(ByVal vSource As iSource, _
                                      Optional ByRef rSrcDMTR As iDMTextRange = Nothing, _
                                      Optional ByVal vOKToPrompt As Boolean = True, _
                                      Optional ByVal vOKToUseCache As Boolean = False) As dmLocateResult
        ' Finds the range a source points to. The document definition is rebuilt with the current
        ' user name and serial, and the browser's current document must have a page model. When
        ' the contents do not match the definition, a CRC match only logs and continues on the
        ' live page; otherwise a cached copy is required, prompting when allowed, and the browser
        ' is navigated to a cache file. The location steps are then replayed from the body.
        On Error GoTo block_err

        Dim lStep As iStep
        Dim lStepIdx As Integer
        Dim lHTMLDoc As HTMLDocument
        Dim lDMHTMLPage As cDMHTMLPage
        Dim lSrcBody As IHTMLElement
        Dim lSrcElem As IHTMLElement
        Dim lDocDefn As iDocDefn
        Dim lSrcDMTR As iDMTextRange
        Dim lMatchCRC As Boolean

        If vSource Is Nothing Then
            LocateSourceDMTR = dmLocateResult.dmBadSourceObject
            GoTo block_exit
        End If

        lDocDefn = oDMLinkLib.iPublic.NewDocDefn
        lDocDefn.Var = vSource.DocDefn.Var
        lDocDefn.FdsUsername = FdsUsername
        lDocDefn.FdsSerial = FdsSerial

        'Find source HTML element
        'Source page must currently be open and must match...
        lHTMLDoc = gIE.Document
        lDMHTMLPage = MyDMPage(lHTMLDoc)
        If lDMHTMLPage Is Nothing Then
            LocateSourceDMTR = dmLocateResult.dmDocNotOpen
            GoTo block_exit
        End If

        ' ContentsMatchDefn also reports through lMatchCRC whether the CRC matched despite the
        ' overall mismatch.
        If Not lDMHTMLPage.ContentsMatchDefn(lDocDefn, lMatchCRC) Then

            If lMatchCRC Then
                EvtaTra.Utilities.Logger.LogInfo("The source document appears to have changed since the requested link was created.")
            Else
                Call lDMHTMLPage.SplitCacheFromXML("", lDocDefn.LocationMarkup, "", "")

                ' An empty cache after splitting the stored markup means no cached copy exists.
                If lDMHTMLPage.CacheHTML = "" Then
                    LocateSourceDMTR = dmLocateResult.dmNoCacheExists
                    GoTo block_exit
                End If

                ' The live document is dropped here, so unless the cache path yields a document,
                ' the step below reports dmDocNotOpen.
                lHTMLDoc = Nothing

                If Not vOKToUseCache Then
                    ' Without prompting and without permission to use the cache, the cache is
                    ' skipped and the lookup ends as dmDocNotOpen.
                    If vOKToPrompt Then
                        If IEMsgBox("The source page appears to have changed." & vbCrLf & _
                                    "Would you like to access a cached version?", _
                                    MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            LocateSourceDMTR = dmLocateResult.dmNoCacheExists
                            GoTo block_exit
                        End If
                        vOKToUseCache = True
                    End If
                End If

                If vOKToUseCache Then
                    If Not oDMLinkLib Is Nothing AndAlso Not oDMLinkLib.iLocation Is Nothing Then
                        ' The cached HTML is written to the definition's cache location before the
                        ' browser is navigated there.
                        Call CreateCacheFile(lDocDefn.LocationCache, lDMHTMLPage.CacheHTML)

                        lHTMLDoc = oDMLinkLib.iLocation.NavToHTMLDoc2(gIE, lDocDefn.LocationCache, True, SourceApp, FdsDocUrl)
                    End If
                End If
            End If
        End If

        If Not lHTMLDoc Is Nothing Then lSrcBody = lHTMLDoc.body

        If lHTMLDoc Is Nothing Or lSrcBody Is Nothing Then
            LocateSourceDMTR = dmLocateResult.dmDocNotOpen
            GoTo block_exit
        End If

        ' Steps run in stored order from the body: each element step narrows the search to the
        ' element it finds, a char-position step cuts a range from the current element, and a
        ' text-range step takes the whole current element. Example: element steps for a table and
        ' then a cell, followed by a char-position step, yield a range inside that cell.
        For lStepIdx = 1 To vSource.LMSteps.Count
            lStep = vSource.LMSteps.Item(lStepIdx)

            Select Case lStep.StepMethod
                Case dmStepMethod.dmElementByTagIdx
                    lSrcElem = Nothing
                    lSrcElem = HTMLElementByTagIdx(lStep.Dimensions, lSrcBody)

                    If lSrcElem Is Nothing Then
                        LocateSourceDMTR = dmLocateResult.dmDMElementNoLongerExists
                        GoTo block_exit
                    Else
                        ' The found element becomes the parent for the next step.
                        lSrcBody = lSrcElem
                    End If

                Case dmStepMethod.dmTxtRangeByCharPos
                    lSrcDMTR = Nothing
                    lSrcDMTR = HTMLTxtRangeByCharPos(lStep.Dimensions, lSrcBody)

                    If lSrcDMTR Is Nothing Then
                        LocateSourceDMTR = dmLocateResult.dmDMTextRangeNoLongerExists
                        GoTo block_exit
                    End If

                Case dmStepMethod.dmDMTxtRange
                    'If it was a txtRng, it was created from an element.
                    lSrcDMTR = Nothing
                    lSrcDMTR = NewDMTextRange(Me, , lSrcBody)

                    If lSrcDMTR Is Nothing Then
                        LocateSourceDMTR = dmLocateResult.dmDMTextRangeNoLongerExists
                        GoTo block_exit
                    End If
                Case Else
                    LocateSourceDMTR = dmLocateResult.dmUnKnownNavmethod
                    GoTo block_exit
            End Select
        Next lStepIdx

        ' When no step produced a range, a range over the last element found is returned.
        If Not lSrcDMTR Is Nothing Then
            'If DMTextRange exists, return it.
            rSrcDMTR = lSrcDMTR
        Else
            'Otherwise return the element.
            rSrcDMTR = NewDMTextRange(Me, , lSrcElem)

        End If

        LocateSourceDMTR = dmLocateResult.dmSourceOpened

        ' Only the dmFDSTPEXEC host updates the document name and the filled-in document URL from
        ' the located source.
        Select Case SourceApp
            Case dmSourceApp.dmFDSTPEXEC
                FdsDocName = vSource.DocDefn.FdsDocName
                FdsDocUrl = ShowFdsUserInfo(vSource.DocDefn.FdsDocUrl)
        End Select

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    ''' <summary>
    ''' Reads "Tag" and "Idx" from the step dimensions. BODY, compared case-insensitively, returns
    ''' the parent itself; an empty tag returns Nothing. Otherwise the relevant children with that
    ''' tag are collected and the Idx-th one is returned. A missing key or an out-of-range index
    ''' raises, is logged, and gives Nothing.
    ''' </summary>
    Private Function HTMLElementByTagIdx(ByVal vDimensions As Collection, ByVal vParent As IHTMLElement) As IHTMLElement
        On Error GoTo block_err

        Dim lTagName As String
        Dim lIdx As Integer
        Dim lElemColl As Collection

        If vParent Is Nothing Then Exit Function

        lTagName = vDimensions.Item("Tag").Value
        If lTagName = "" Then Exit Function

        If UCase(lTagName) = UCase("BODY") Then
            HTMLElementByTagIdx = vParent
            Exit Function
        End If

        lIdx = vDimensions.Item("Idx").Value

        lElemColl = RelevantElements(vParent.children,
                                     dmRelevantHTMLTags.dmAny,
                                     vParent,
                                     lTagName,
                                     lIdx)

        If lElemColl Is Nothing Then GoTo block_exit

        HTMLElementByTagIdx = lElemColl.Item(lIdx)

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit

    End Function

    ''' <summary>
    ''' True only when linking is on and the running application object obtained with the class name
    ''' shown answers the license-check event with a true response. There is no Catch: a failure in
    ''' GetObject or in the event call reaches the caller after the invoker is disposed.
    ''' </summary>
    Public Function CanSendToExcel() As Boolean
        Dim lRensaLorDispatcherInvoker As New RensaLorDispatcherInvoker

        Try

            If lRensaLorDispatcherInvoker.XlinkOn Then
                Dim xlApp = GetObject(Class:="Excel.Application")
                Dim response = mDOM.DMCoiCom.SubmitGeneralEvent(xlApp, "RalroMexExcel.LicenseCheck")
                If response Then
                    Return True
                End If
            Else
                Return False
            End If
            Return False
        Finally
            If lRensaLorDispatcherInvoker IsNot Nothing Then lRensaLorDispatcherInvoker.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sends every number inside the selection, or inside the highlight when nothing is selected.
    ''' The range is split into numeric sub-ranges: none gives a notice and False, one is sent
    ''' directly, several are checked for free vertical cells first. Occupied cells need the user's
    ''' consent to replace, after which each number is sent with the replace flag and no
    ''' active-window prompt.
    ''' </summary>
    Private Function SendNumbersWithinTextRange(vCultureResolver As SDMUtilities.Models.ICultureResolver,
                                                Optional ByVal vNewOperator As String = "",
                                                Optional ByVal vAllTheWay As Boolean = False,
                                                Optional ByVal vIsContext As Boolean = False) As Boolean
        On Error GoTo block_err
        Dim lDMTR As iDMTextRange
        Dim lTRC As Collection
        Dim lTR As iDMTextRange
        Dim lError As String = String.Empty
        Dim lResult As Boolean
        Dim lReplaceTarget As Boolean

        If ActiveDMHTMLPage Is Nothing Then
            Call EvtaTra.Utilities.Logger.LogError("Trying to send number while ActiveDMHTMLPage is nothing." & Environment.NewLine _
                                                        & "StackTrace:" & Environment.NewLine & Environment.StackTrace.ToString)
            Return False
        End If

        If Not ActiveDMHTMLPage.SelectedDMTR Is Nothing Then
            lDMTR = ActiveDMHTMLPage.SelectedDMTR
        ElseIf Not ActiveDMHTMLPage.HighlightedDMTR Is Nothing Then
            lDMTR = ActiveDMHTMLPage.HighlightedDMTR
        Else
            Call EvtaTra.Utilities.Logger.LogError("No selected DMTR or highlighted DMTR. Cancelling the export." & Environment.NewLine _
                                                        & "StackTrace:" & Environment.NewLine & Environment.StackTrace.ToString)

            Return False

        End If

        lTRC = lDMTR.GetNumericalTextRangeCollection

        If lTRC Is Nothing OrElse lTRC.Count = 0 Then
            RaiseEvent NeedsToShowInfo("Selected text does not contain any numbers. If you wish to export text, please uncheck ""Extract & export numeric data only"" in Export settings.")
            Exit Function
        ElseIf lTRC.Count = 1 Then
            ' The single-number path returns the send result directly and does not activate the
            ' destination window here.
            Dim lTempDMTR As iDMTextRange = lTRC.Item(1)
            lResult = SendSingleTextRange(lTempDMTR, vIsContext, vNewOperator, vAllTheWay, _
                                          NavigationMode, ParentWindowHwnd, False, False, vCultureResolver)
            Return lResult
        Else

            ' The count is converted to Short, so more than 32767 numbers raises a conversion
            ' error, which block_err logs, and the function returns False.
            Dim isCellsAvailable = CheckCellsAvailability(lTRC.Count, True, lError)

            If lError <> "" Then
                DMVBLibB.iScreen.DMMsgBox("", lError, MsgBoxStyle.Exclamation, "BelreVo")
                Return False
            End If

            ' CheckCellsAvailability also returns False with an empty message when linking is
            ' off. That case returns False here without a replace prompt.
            If Not isCellsAvailable AndAlso Not IsXlinkOn() Then Return False
            If Not isCellsAvailable Then
                If DMVBLibB.iScreen.DMMsgBox("", "Some of the cells are pre-occupied. Do you want to replace them?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "BelreVo") <> MsgBoxResult.Yes Then
                    Return False
                Else
                    lReplaceTarget = True
                End If
            End If

            For Each lTR In lTRC
                ' The ranges are sent in collection order with the same operator, context flag and
                ' mode for each.
                SendSingleTextRange(lTR, vIsContext, vNewOperator, vAllTheWay, NavigationMode, ParentWindowHwnd, True, lReplaceTarget, vCultureResolver)
            Next lTR

        End If

        ' The window with class XLMAIN is brought forward after a multi-number send.
        Call ActivateDestApp(DMUtilities.Win.FindWindow("XLMAIN"))
        Return True
block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function


    ''' <summary>
    ''' Builds a source for the given range without numeric parsing and a style without date
    ''' detection, then sends both through SendXlinkSource.
    ''' </summary>
    Private Function SendSingleTextRange(ByRef rDMTR As iDMTextRange, vIsContext As Boolean, vNewOperator As String, vAllTheWay As Boolean, vNavigationMode As Integer, vNextHWnd As Integer, vDoNotPromptActiveWindow As Boolean, vForceReplacePreOccupiedCells As Boolean, vCultureResolver As SDMUtilities.Models.ICultureResolver) As Boolean
        On Error GoTo block_err

        Dim lSource As iSource
        Dim lStyle As Object
        Dim lResult As Boolean

        lSource = LinkSourceToSendWithSpecifiedTextRange(vCultureResolver, vIsContext, rDMTR)
        lStyle = LinkStyleToSendWithSpecifiedTextRange(vIsContext, rDMTR, False)
        lResult = SendXlinkSource(lSource, lStyle, vNewOperator, vAllTheWay, vIsContext, vNavigationMode, vNextHWnd, vDoNotPromptActiveWindow, vForceReplacePreOccupiedCells)

        Return lResult

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit

    End Function

    ''' <summary>
    ''' With linking off, the function ends through Exit Function with False and leaves
    ''' rErrorMessage untouched, which SendNumbersWithinTextRange tells apart with IsXlinkOn. A
    ''' missing dispatcher sets an error message; otherwise the dispatcher checks the cells. The
    ''' invoker is always disposed by Using.
    ''' </summary>
    Private Function CheckCellsAvailability(ByVal vNumberOfCellsToCheck As Short, ByVal vVertical As Boolean, ByRef rErrorMessage As String) As Boolean
        Try
            Using lRensaLorDispatcherInvoker = New RensaLorDispatcherInvoker
                If Not lRensaLorDispatcherInvoker.XlinkOn Then Exit Function
                If lRensaLorDispatcherInvoker.RensaLorDispatcher Is Nothing Then
                    rErrorMessage = "Excel is not availble."
                    Return False
                End If
                Return lRensaLorDispatcherInvoker.RensaLorDispatcher.CheckIfCellsAreAvailable(vNumberOfCellsToCheck, vVertical, rErrorMessage)
            End Using
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("Failed to check cells availability", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a short-lived invoker only to read whether linking is on, and disposes it at once.
    ''' </summary>
    Private Function IsXlinkOn() As Boolean
        Using lRensaLorDispatcherInvoker = New RensaLorDispatcherInvoker
            Return lRensaLorDispatcherInvoker.XlinkOn
        End Using
    End Function

    Public Function SendXlinkSource(ByVal vSource As iSource, _
                                    ByVal vStyle As Object, _
                                    Optional ByVal vNewOperator As String = "", _
                                    Optional ByVal vAllTheWay As Boolean = False, Optional ByVal vIsContext As Boolean = False, _
                                    Optional ByVal vNavigationMode As Integer = 0, Optional vNextHWnd As Integer = 0, Optional vDoNotPromptActiveWindow As Boolean = False, _
                                    Optional ByVal vForceReplacePreOccupiedCells As Boolean = False) As Boolean
        On Error GoTo block_err
        Dim lTableMode As Boolean
        ' Table mode is passed on only when the mode value is exactly 1.
        lTableMode = (vNavigationMode = 1)


        If Not SendSourceToDestApp(vSource, vStyle, lTableMode, vNewOperator, , , vIsContext, vDoNotPromptActiveWindow, vForceReplacePreOccupiedCells) Then
            Exit Function
        End If

        'If we do not need static operator, simply return True.
        If vNewOperator <> "" Then Exit Function

        ' True only when the send succeeded and no operator was given; with an operator such as
        ' "+" a successful send still returns False.
        SendXlinkSource = True

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    ' Set vIsInTableMode when setting a range link with a selection of multiple cells.
    Public Function SendSourceToDestApp(ByVal vSource As iSource,
                                        ByVal vStyleVar As Object,
                                        ByVal vIsInTableMode As Boolean,
                                        Optional ByVal vNewOperator As String = "",
                                        Optional ByRef rHwnd As Integer = Nothing,
                                        Optional ByVal vTable As iDMTable = Nothing,
                                        Optional ByVal vIsContext As Boolean = False,
                                        Optional ByVal vDoNotPromptActiveWindow As Boolean = False,
                                        Optional ByVal vForceReplacePreOccupiedCells As Boolean = False) As Boolean

        ' Sends either a table or a single source. A table goes through UpdateAreaFromDMTable2; a
        ' source goes through DMXLinkUpdateFromIE5 as encrypted XML. When the first attempt fails
        ' and returns a non-empty lDestHwnd string, the send is retried as a forced replace, or
        ' after ContinueIfCellOccupied approves it. The window with class XLMAIN is activated only
        ' on success.
        Dim lDestAppInfo As String = String.Empty
        Dim lTableFail As Boolean
        Dim lSrcBad As Boolean
        Dim lDestHwnd As String = String.Empty
        Dim lEnableForcingSingleCellExport As Boolean
        Dim lTransferOption As iLinkLibPublic.dmTransferOptions

        ' lTableFail is set whenever a table is passed and selects the table branch below.
        If Not vTable Is Nothing Then lTableFail = True

        Try
            Using lRensaLorDispatcherInvoker = New RensaLorDispatcherInvoker

                If Not lRensaLorDispatcherInvoker.XlinkOn Then
                    Return False
                End If

                If lTableFail Then
                    Dim lArr = vTable.GetVar
                    lSrcBad = Not lRensaLorDispatcherInvoker.RensaLorDispatcher.UpdateAreaFromDMTable2(lArr, vIsInTableMode, lDestAppInfo, False, False)
                ElseIf Not vSource Is Nothing Then
                    lSrcBad = Not lRensaLorDispatcherInvoker.RensaLorDispatcher.DMXLinkUpdateFromIE5(vSource.EncryptedXML, vIsInTableMode,
                                                                                                   vNewOperator, DMUserSettings.MoveDownXL, lDestAppInfo, False, lDestHwnd,
                                                                                                   vIsContext, lTransferOption, lEnableForcingSingleCellExport, vStyleVar)
                End If

                'Check if we need to retry transfer with append mode.
                If lSrcBad And lDestHwnd <> "" Then
                    ' The forced-replace flag skips the dialog and retries with dmReplaceCell.
                    If vForceReplacePreOccupiedCells Then
                        'Now we force the program to do replacing cell.
                        lTransferOption = iLinkLibPublic.dmTransferOptions.dmReplaceCell
                        lSrcBad = Not lRensaLorDispatcherInvoker.RensaLorDispatcher.DMXLinkUpdateFromIE5(vSource.EncryptedXML, vIsInTableMode,
                                                                                       vNewOperator, DMUserSettings.MoveDownXL, lDestAppInfo, True, ,
                                                                                       vIsContext, lTransferOption, lEnableForcingSingleCellExport, vStyleVar)

                    ElseIf ContinueIfCellOccupied(lDestHwnd, lTransferOption, lEnableForcingSingleCellExport, vNewOperator) Then
                        ShowExportContextToExcelCommentWarning(lTransferOption)
                        lSrcBad = Not lRensaLorDispatcherInvoker.RensaLorDispatcher.DMXLinkUpdateFromIE5(vSource.EncryptedXML, vIsInTableMode, vNewOperator,
                                                            DMUserSettings.MoveDownXL, lDestAppInfo, True, , vIsContext, lTransferOption, lEnableForcingSingleCellExport, vStyleVar)
                    End If
                End If

                ' When the user chose to skip the cell, the failure returns False without an error
                ' message.
                If lTransferOption = iLinkLibPublic.dmTransferOptions.dmExportFail And lSrcBad And lDestHwnd <> "" Then
                    ' User wants to skip this cell.
                    Return False
                End If

                If lSrcBad Then
                    'Draw error message...
                    If lDestAppInfo <> "" Then
                        ' The destination's own error text is shown only when it is non-empty; the
                        ' function returns False either way.
                        Call MsgBoxHelper(ParentWindowHwnd, lDestAppInfo, MsgBoxStyle.Exclamation, "BelreVo")
                    End If

                    Return False
                End If

                rHwnd = DMUtilities.Win.FindWindow("XLMAIN")
                Call ActivateDestApp(rHwnd)
                Return True
            End Using

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("Failed to send source to dest app", ex)
            Return False
        Finally
            ' On every exit path the table data is cleared and the shared tag-name cache is
            ' emptied.
            If vTable IsNot Nothing Then
                vTable.Clear()
            End If
            SDMUtilities.Utilities.HtmlTagNamePropertyCache.Instance.ClearCache()
        End Try

    End Function

    ''' <summary>
    ''' Shows the context-as-comment warning only when the chosen option is dmExportContextAndLink
    ''' and the link settings export context as a comment plus link; errors are logged and never
    ''' reach the export.
    ''' </summary>
    Private Shared Sub ShowExportContextToExcelCommentWarning(selectedExportingOption As iLinkLibPublic.dmTransferOptions)
        Try
            Dim xlinkSettings As New SDMUtilities.Utilities.XLinkSettings(mDOM.oDMLinkLib.iPublic)
            If selectedExportingOption = iLinkLibPublic.dmTransferOptions.dmExportContextAndLink _
                AndAlso xlinkSettings.ShouldExportContextLinkAsCommentAndLink Then
                SDMUtilities.Utilities.LinkedItemHelper.ShowContextToCommentWarningIfNecessary(xlinkSettings)
            End If
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Private Function SendHTMLSourceToDestApp(cultureResolver As SDMUtilities.Models.ICultureResolver,
                                             Optional ByVal vNewOperator As String = "",
                                             Optional ByRef rHwnd As Integer = Nothing,
                                             Optional ByVal vTable As iDMTable = Nothing,
                                             Optional ByVal vIsContext As Boolean = False) As Boolean
        On Error GoTo block_err

        'Users want right edge of the table.
        Dim lSource As iSource = Nothing
        ' Without a table, the source and style come from the current selection or highlight; with
        ' a table both stay Nothing and only the table is sent, always with the table-mode flag
        ' False.
        Dim lStyle = Nothing

        ' The source and style are built only when no table is passed.
        If vTable Is Nothing Then
            lSource = Me.LinkSourceToSend(cultureResolver, vIsContext)
            lStyle = LinkStyleToSend(vIsContext)
        End If

        SendHTMLSourceToDestApp = SendSourceToDestApp(lSource, lStyle, False, vNewOperator, rHwnd, vTable, vIsContext)

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function


    Friend Function BuildSource(ByVal vDMTR As ITextRange,
                                    ByVal vCultureResolver As SDMUtilities.Models.ICultureResolver,
                                    Optional ByVal vAttemptNumeric As Boolean = True,
                                    Optional ByVal vOnlyNumeric As Boolean = False,
                                    Optional ByVal vSilent As Boolean = False
                                    ) As iSource
        ' Builds a complete, locatable source: it resolves a culture, creates the valued source,
        ' adds a context of five from the range, adds a char-position step for a DMTextRange, then
        ' adds element steps up to BODY and a document definition. Any missing piece ends with
        ' Nothing; only a full success sets LocateResult to -1 and returns the source.
        On Error GoTo block_err

        Dim lSource As iSource
        Dim lStep As iStep
        Dim lSrcElem As IHTMLElement = Nothing
        Dim lCulture As CultureInfo

        lCulture = vCultureResolver.ResolveCulture()

        ' A resolver that returns no culture cancels the build silently, with only a debug log.
        If lCulture Is Nothing Then
            EvtaTra.Utilities.Logger.LogDebug("Culture info was not provided, cancel the source building procedure.",, 3)
            Exit Function
        End If

        lSource = CreateHtmlElementSource(vDMTR, lCulture, vAttemptNumeric, vOnlyNumeric, vSilent)

        If lSource Is Nothing Then Exit Function

        lSource.Context = vDMTR.GetContext(5)

        'INF: DMTextRange can only contain text in a single element.
        If vDMTR.TagName = "DMTextRange" Then
            'Create based on char pos.
            lStep = vDMTR.BuildStepByCharPos(lSrcElem, False)
            If lStep Is Nothing Then Exit Function
            lSource.AddLMStep(lStep)
        End If

        'Find owning relavent element.
        lSrcElem = RelevantElement(lSrcElem,
                                   dmRelevantHTMLTags.dmTextOrTableRelated)
        If lSrcElem Is Nothing Then Exit Function

        If Not BuildHtmlElementSteps(lSource, lSrcElem) Then GoTo block_exit

        If BuildHtmlElementDocDefn(lSource, lSrcElem) Is Nothing Then GoTo block_exit

        lSource.LocateResult = -1

        'If we've reached this point, everything worked.
        Return lSource

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit

    End Function


    ' Build a tableCell source. This source is generated entirely from
    ' the precedent cell data, it steps from the closest element to the 
    ' cell itself.
    ' It can accept a passed-in DocDefn.
    Friend Function BuildTableCellSource(ByVal vTableCell As iDMTableCell,
                                         ByRef rDocDefn As iDocDefn,
                                         ByVal vCultureInfo As CultureInfo,
                                             Optional ByVal vAttemptNumeric As Boolean = True,
                                             Optional ByVal vOnlyNumeric As Boolean = False,
                                             Optional ByVal vSilent As Boolean = False
                                         ) As iSource
        ' Variant of BuildSource for one table cell that takes its context from the cell and
        ' starts the element steps at the cell element. The document definition is shared through
        ' rDocDefn: the first call builds it and hands it back, and later calls attach the same
        ' object. Example: sending three cells with one variable loads the document definition
        ' once.
        On Error GoTo block_err

        If vTableCell Is Nothing Then Exit Function
        Dim lDMTR = CType(vTableCell.TextRange, iDMTextRange)
        If lDMTR Is Nothing Then Exit Function


        Dim lNewSource = CreateHtmlElementSource(lDMTR, vCultureInfo, vAttemptNumeric, vOnlyNumeric, vSilent) ' As iSource
        If lNewSource Is Nothing Then Exit Function
        lNewSource.Context = vTableCell.Context

        If lDMTR.TagName = "DMTextRange" Then
            'Create based on char pos.
            Dim lStep = lDMTR.BuildStepByCharPos(, True)
            If lStep Is Nothing Then Exit Function

            lNewSource.AddLMStep(lStep)
        End If

        'Find owning relavent element.
        Dim lRelevantElem As IHTMLElement = lDMTR.CellElement
        If lRelevantElem Is Nothing Then Exit Function

        If Not BuildHtmlElementSteps(lNewSource, lRelevantElem) Then Exit Function

        ' A supplied definition is attached as is, without reloading from the document or adding
        ' the user context.
        If Not rDocDefn Is Nothing Then
            lNewSource.DocDefn = rDocDefn
        Else
            rDocDefn = BuildHtmlElementDocDefn(lNewSource, lRelevantElem)
        End If
        If rDocDefn Is Nothing Then Exit Function

        lNewSource.LocateResult = -1

        'If we've reached this point, everything worked.
        Return lNewSource

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit

    End Function

    ' Builds a source from the closest tag to the farthest tag.
    ' Adds to the vSource its steps.
    Private Function BuildHtmlElementSteps(ByVal vSource As iSource, ByVal vHtmlElement As IHTMLElement) As Boolean
        On Error GoTo block_err

        ' Adds one tag-and-index step per element while walking up the DOM, stopping after the
        ' step whose element or parent is BODY. Example: a TD inside TR, TBODY and TABLE under
        ' BODY adds four steps, for TD, TR, TBODY and TABLE. A missing step or parent marks the
        ' source dmDMElementNoLongerExists and returns False, keeping any steps already added.
        If vHtmlElement Is Nothing OrElse vSource Is Nothing Then Exit Function

        Dim lStep As iStep
        Dim lParentSrcElem As IHTMLElement
        Dim lLastSrcElem = vHtmlElement

        'Continue to step up the DOM building steps until a CRC can be derived...
        Do
            lStep = Nothing
            lParentSrcElem = Nothing

            lStep = BuildStepForElementByTagIdx(lLastSrcElem, lParentSrcElem)

            If lStep Is Nothing Or lParentSrcElem Is Nothing Then
                vSource.LocateResult = dmLocateResult.dmDMElementNoLongerExists
                GoTo block_exit
            End If
            vSource.AddLMStep(lStep)

            'Stop setting CRC if you reach the BODY element, or if our last step actually got to the body.
            If lLastSrcElem.tagName = "BODY" OrElse lParentSrcElem.tagName = "BODY" Then Exit Do

            'Try to build another step with our parent element.
            lLastSrcElem = lParentSrcElem
        Loop

        BuildHtmlElementSteps = True

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit

    End Function

    ' Builds a DocDefn for a given HTML element. This document includes
    ' things like a CRC that can be derived from the relative location of each
    ' ancestor, the CRC of the title, and a lexical representation of the DOM near
    ' the given html element.
    ' Creates the DocDefn in vSource. Returns the DocDefn for additional interaction 
    ' field if required.
    Private Function BuildHtmlElementDocDefn(ByVal vSource As iSource,
                              ByVal vHtmlElement As IHTMLElement) As iDocDefn

        On Error GoTo block_err

        ' Loads a new document definition from the element's owning document, adds the user
        ' context for FDSTP hosts, and returns it; missing input or document gives Nothing.
        If vSource Is Nothing OrElse vHtmlElement Is Nothing Then Exit Function

        Dim lHTMLDoc = CType(vHtmlElement.document, HTMLDocument)

        If lHTMLDoc Is Nothing Then Exit Function

        vSource.DocDefn = oDMLinkLib.iPublic.NewDocDefn
        vSource.DocDefn.LoadFromHTMLDoc(lHTMLDoc)
        AddFdsContextToDocDefn(vSource.DocDefn)
        Return vSource.DocDefn

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    Private Function CreateHtmlElementSource(ByVal vDMTR As ITextRange,
                                             ByVal vCultureInfo As CultureInfo,
                                            Optional ByVal vAttemptNumeric As Boolean = True,
                                            Optional ByVal vOnlyNumeric As Boolean = False,
                                            Optional ByVal vSilent As Boolean = False) As iSource
        On Error GoTo block_err
        ' Creates a source in the passed in DMTR, without steps or a DocDefn
        ' This source builds a Style with the most basic parameters available.

        If vDMTR Is Nothing Then Exit Function

        ' Makes a bare source: source app, the URL for dmFDSTPEXEC, and the value parsed from the
        ' range's text with the given numeric flags and culture. No steps and no document
        ' definition are added here.
        Dim lSource As iSource = oDMLinkLib.iPublic.NewSource

        lSource.SourceApp = SourceApp
        If SourceApp = iLinkLibConst.dmSourceApp.dmFDSTPEXEC Then
            lSource.SyvarelUrl = SyvarelUrl
        End If

        ' The text is assigned through the parameterized UpdateValue property, with an empty
        ' string and a default Date as the extra arguments.
        lSource.UpdateValue(vAttemptNumeric, vOnlyNumeric, "", New Date, vCultureInfo) = vDMTR.InnerText

        ' The value is read back with numeric parsing on; Nothing or an empty string means no
        ' usable link, the user is told unless vSilent is set, and Nothing is returned.
        If lSource.UpdateValue(True, False) Is Nothing OrElse lSource.UpdateValue(True, False).ToString = "" Then
            If Not vSilent Then
                IEMsgBox("A valid link could not be created based on your selection.  Please note that this could be due to your current settings under the General tab of the BelreVo Options form.  Please make a new selection and/or change your settings and try again.")
            End If
            lSource = Nothing
        End If

        Return lSource

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function


    Friend Sub AddFdsContextToDocDefn(ByRef rDocDefn As iDocDefn)
        On Error GoTo block_err

        ' Copies the source app, user name, serial, document name and document URL into the
        ' definition, but only for FDSTP source apps and only when the link library is available.
        If oDMLinkLib Is Nothing OrElse _
           oDMLinkLib.iPublic Is Nothing Then
            GoTo block_exit

        End If


        If Not oDMLinkLib.iPublic.IsFdstpSourceApp(Me.SourceApp) Then
            GoTo block_exit
        End If

        rDocDefn.SourceApp = Me.SourceApp
        rDocDefn.FdsUsername = Me.FdsUsername
        rDocDefn.FdsSerial = Me.FdsSerial
        rDocDefn.FdsDocName = Me.FdsDocName
        rDocDefn.FdsDocUrl = Me.FdsDocUrl

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    Private Function HTMLTxtRangeByCharPos(ByVal vDimensions As Collection, ByVal vElement As IHTMLElement) As iDMTextRange
        On Error GoTo block_err

        Dim lBeg As Integer
        Dim lLen As Integer

        If vElement Is Nothing Then
            HTMLTxtRangeByCharPos = Nothing
            GoTo block_exit
        End If

        ' Start position and length are read from the "Beg" and "Len" entries; a missing entry
        ' raises, is logged, and gives Nothing.
        lBeg = vDimensions.Item("Beg").Value
        lLen = vDimensions.Item("Len").Value

        'Return a textrange from this element and text.
        Return NewDMTextRange(Me, , vElement, lBeg, lLen)

block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit

    End Function


    Private Sub CreateCacheFile(ByVal vFullName As String,
                                ByVal vHTML As String)
        On Error GoTo block_err

        ' The file is written first and then recorded in the user settings as a temporary cache
        ' file.
        Call oDMVBLib.iFile.WriteToFile(vFullName, vHTML)
        Call DMUserSettings.RecordTempCacheFile(vFullName)

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit

    End Sub

    Private Sub SetHotkeyHook(ByVal vPageHwnd As IntPtr)
        Try
            ' Installs a keyboard hook on the current thread only (module 0 and the current thread
            ' id) that calls mDOM.BHOKeyListener, and records the page window so EnsureLoaded will
            ' not install a second hook.
            If SourceApp = iLinkLibConst.dmSourceApp.dmFDSTPEXEC Then Exit Sub

            'Set global info
            gHotKeyHwnd = vPageHwnd.ToInt32
            ' 2 = WH_KEYBOARD
            gHotKeyHook = DMUtilities.Win.SetWindowsHookEx(2, AddressOf mDOM.BHOKeyListener, 0, _
                                                           DMUtilities.Win.GetCurrentThreadId)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Private Sub ReleaseHotkeyHook()
        On Error GoTo block_err
        If SourceApp = iLinkLibConst.dmSourceApp.dmFDSTPEXEC Then Exit Sub

        ' Unhooks only when a hook handle exists, then resets both the handle and the page window
        ' so EnsureLoaded can install a new hook later.
        If Me.IsHookSet Then
            DMUtilities.Win.UnhookWindowsHookEx(mDOM.gHotKeyHook)
        End If
        gHotKeyHwnd = 0
        gHotKeyHook = IntPtr.Zero

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    ''' <summary>
    ''' A hook counts as set whenever the shared handle in mDOM is nonzero.
    ''' </summary>
    Private ReadOnly Property IsHookSet() As Boolean
        Get
            Return (mDOM.gHotKeyHook <> IntPtr.Zero)
        End Get
    End Property

    Public Function ActiveElementTagName() As String
        On Error GoTo block_err

        If Not ActiveDMHTMLPage Is Nothing Then
            If Not ActiveDMHTMLPage.HTMLDoc Is Nothing Then
                ' The document's runtime wrapper must still be attached before its activeElement
                ' is read; any error leads to an empty result without logging.
                If DMUtilities.ComObjectReleaser.IsRcwAttachedTo(ActiveDMHTMLPage.HTMLDoc) Then
                    If Not ActiveDMHTMLPage.HTMLDoc.activeElement Is Nothing Then
                        Return ActiveDMHTMLPage.HTMLDoc.activeElement.tagName
                    End If
                End If
            End If
        End If

block_exit:
        Exit Function

block_err:
        GoTo block_exit

    End Function

    Public Function SearchTerms(ByVal vTerm As String,
                                Optional ByVal vWholewordonly As Boolean = False,
                                Optional ByVal vMatchCase As Boolean = False) As Integer

        On Error GoTo block_err

        ' Delegates to the active page's term search; without a page it returns 0, and without a
        ' document it logs and returns 0.
        If Not ActiveDMHTMLPage Is Nothing Then
            If ActiveDMHTMLPage.HTMLDoc Is Nothing Then
                EvtaTra.Utilities.Logger.LogError("Please select a file before search terms.")
                GoTo block_exit
            End If
            Return ActiveDMHTMLPage.SearchTerms(vTerm, vWholewordonly, vMatchCase)
        End If
block_exit:
        Exit Function
block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function


    Friend Function ContinueIfCellOccupied(ByVal vContents As String,
                                           ByRef rTransferOption As iLinkLibPublic.dmTransferOptions,
                                           vChooseOperator As Boolean,
                                           ByRef rNewOperator As Object
                                           ) As Boolean
        ' When the settings always replace on export, the function chooses dmReplaceCell without a
        ' dialog and leaves the operator untouched. Otherwise the dialog supplies both the
        ' transfer option and the operator, and the result is True unless the choice is
        ' dmExportFail. The choice is logged on both paths.
        On Error GoTo block_err

        If gUserSettings.ReplaceTargetOnExport Then
            ContinueIfCellOccupied = True
            rTransferOption = iLinkLibPublic.dmTransferOptions.dmReplaceCell
            LogExportReplaceUsage(rTransferOption)
            Exit Function
        End If

        Dim lObj As New DMLinkLibB.fDialog(vContents, vChooseOperator)

        lObj.ShowDialog()
        rTransferOption = lObj.gResult
        LogExportReplaceUsage(rTransferOption)

        rNewOperator = lObj.gOperator

        Return rTransferOption <> iLinkLibPublic.dmTransferOptions.dmExportFail
block_exit:
        Exit Function
block_err:
        EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    Private Sub gUserSettings_OnParagraphSearchStrChange(ByVal lStr As String) Handles gUserSettings.OnParagraphSearchStrChange
        On Error GoTo block_err
        ' Forwards the settings' paragraph search change to this object's listeners.
        RaiseEvent OnParagraphSearchStrChange(lStr)

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    Private Sub gUserSettings_OnTableSearchStrChange(ByVal lStr As String) Handles gUserSettings.OnTableSearchStrChange
        On Error GoTo block_err

        ' Forwards the settings' table search change to this object's listeners.
        RaiseEvent OnTableSearchStrChange(lStr)

block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub

    Public Function SelectedText() As String
        On Error GoTo block_err
        ' Text of the tracked selection only; Nothing when there is no page or no selection.
        If ActiveDMHTMLPage Is Nothing Then Return Nothing
        If ActiveDMHTMLPage.SelectedDMTR Is Nothing Then
            Return Nothing
        End If
        Return ActiveDMHTMLPage.SelectedDMTR.InnerText
block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    Public Function NativeSelectedText() As String
        On Error GoTo block_err
        ' Reads the browser's own selection rather than the tracked one, and returns an empty
        ' string unless that selection's type is "Text".
        If ActiveDMHTMLPage Is Nothing Then Return String.Empty
        If ActiveDMHTMLPage.HTMLDoc Is Nothing Then Return String.Empty
        If ActiveDMHTMLPage.HTMLDoc.selection.type <> "Text" Then
            Return String.Empty
        Else
            Return CType(ActiveDMHTMLPage.HTMLDoc.selection.createRange(), IHTMLTxtRange).text
        End If
block_exit:
        Exit Function

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Function

    Protected Overrides Sub OnDispose()
        On Error GoTo block_err
        ' Turning events off first releases the hook and clears highlights; the instance is then
        ' removed from the shared collection by its key before mDOM.Terminate runs.
        Me.IEEventsOn = False
        If Not mDOM.gCollBHO Is Nothing Then
            mDOM.gCollBHO.Remove(gKey)
        End If
        Call mDOM.Terminate()
block_exit:
        Exit Sub

block_err:
        Call EvtaTra.Utilities.Logger.LogError(Err.Description)
        Resume block_exit
    End Sub


    ' Verfies that the given text range exists and has the desired single
    ' range count.
    Private Function VerifyTextRange(ByVal textRange As ITextRange,
                                     ByVal description As String,
                                     ByVal asSingleRange As Boolean) As Boolean
        ' A Nothing range is logged at debug level, and a single-range mismatch is logged as a
        ' warning with both the expected and the actual values; both give False.
        Try
            If textRange Is Nothing Then

                Call EvtaTra.Utilities.Logger.LogDebug(description & " is nothing", 4)
                Return False
            End If

            If textRange.IsSingleRange <> asSingleRange Then
                EvtaTra.Utilities.Logger.LogWarning(
                    String.Format("Caller is expecting {0} as [single text range: {1}] while provided text range is [single text range: {2}]",
                                  description,
                                  asSingleRange,
                                  textRange.IsSingleRange),
                    4)
                Return False
            End If

            Return True
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return False
        End Try
    End Function

    ' Verify that the given text range type has the desired single range count.
    Private Function VerifyTextRange(
                     ByVal selectionType As TextRangeSelectionType,
                     ByVal shouldBeSingleRange As Boolean) As Boolean
        ' Picks the highlighted or the selected range by type and checks it; an unmatched type
        ' leaves the range Nothing, which gives False.
        Try
            If Not VerifyActiveDmHtmlPage() Then
                Return False
            End If

            Dim textRange As ITextRange
            Select Case selectionType
                Case TextRangeSelectionType.HighlightedDMTR
                    textRange = ActiveDMHTMLPage.HighlightedDMTR
                Case TextRangeSelectionType.SelectedDMTR
                    textRange = ActiveDMHTMLPage.SelectedDMTR
            End Select

            Return VerifyTextRange(textRange, selectionType.ToString, shouldBeSingleRange)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return False
        End Try

    End Function

    ' Verifies that the active page member is initialized.
    Private Function VerifyActiveDmHtmlPage()
        Try
            If ActiveDMHTMLPage Is Nothing Then
                Call EvtaTra.Utilities.Logger.LogDebug("ActiveDMHTMLPage is nothing", 4)
                Return False
            End If

            Return True
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return False
        End Try

    End Function

    ' Wrapper of ActiveDMHTMLPage.HighlightedDMTR that casts to a
    ' single iDMTextRange type (or returns nothing on failure).
    Private Function ActiveHighlightedDMTextRange() As iDMTextRange
        Try
            ' A Nothing ActiveDMHTMLPage raises here and is logged, so callers get Nothing instead
            ' of an exception.
            Return TryCast(ActiveDMHTMLPage.HighlightedDMTR, iDMTextRange)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    ' Wrapper of ActiveDMHTMLPage.SelectedDMTR that casts to a
    ' single iDMTextRange type (or returns nothing on failure).
    Private Function ActiveSelectedDMTextRange() As iDMTextRange
        Try
            ' TryCast gives Nothing when the selection is not an iDMTextRange, and a missing page
            ' is logged and also gives Nothing.
            Return TryCast(ActiveDMHTMLPage.SelectedDMTR, iDMTextRange)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    ' Wrapper of ActiveDMHTMLPage.HighlightedDMTR that casts to a
    ' TextRangeCollection type (or returns nothing on failure).
    Private Function ActiveHighlightedTextRangeCollection() As TextRangeCollection
        Try
            ' Gives the multi-range highlight used in column mode, or Nothing when the highlight
            ' is a different type or the page is missing.
            Return TryCast(ActiveDMHTMLPage.HighlightedDMTR, TextRangeCollection)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

End Class
