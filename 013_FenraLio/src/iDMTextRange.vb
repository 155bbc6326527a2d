' Wraps an MSHTML text range (IHTMLTxtRange) and adds positioning, numeric search, table-cell
' context and highlighting on top of it. FindNumericValue narrows the held range to the next
' number. It can require a currency symbol and can stay within the paragraph or table of the
' page's selected or highlighted range. GetNumericalTextRangeCollection repeats that search over
' fresh duplicates to collect every number in the range. Highlight saves the current background
' colour, which RevertHighlighting restores, so the two are meant to be called as a pair. Most
' members log exceptions and return a default (0, False, "" or Nothing) instead of throwing.
Imports mshtml
Imports EvtaTra.Utilities
Imports SDMUtilities.Utilities

Partial Public Class iDMTextRange
    Implements DMLinkLibB.IDMTableCellTextRange
    Implements ITextRange


    Private gParentCell As DMLinkLibB.iDMTableCell
    Dim gDocBodyLength As Integer

    Public WriteOnly Property DocBodyLength() As Integer
        Set(ByVal vVal As Integer)
            gDocBodyLength = vVal
        End Set
    End Property

    ''' <summary>
    ''' Host object shared with every duplicate made through mHTML.NewDMTextRange. It also supplies
    ''' the ExportNegative option and the active page.
    ''' </summary>
    Private gDMBHO As FenraLio.iDMBHO
    Dim gNumericWithNegativeFlag As Boolean
    Private gHTMLTxtRange As IHTMLTxtRange
    Private gHTMLTxtRangeToHighlight As IHTMLTxtRange
    Public OrgFontColorCollection As Collection
    Public OrgBoldCollection As Collection
    Public OrgUnderlineCollection As Collection
    ''' <summary>
    ''' Saved border width, colour and a flag that RevertTableBorderHighlighting needs before it
    ''' will restore anything; the flag is only read in this part of the class.
    ''' </summary>
    Private TableOriginalBorderWidth As String
    Private TableOriginalBorderColor As String
    Private TableSavedBorderSettings As Boolean
    Public OrgSearchTermBackColor As String
    ''' <summary>
    ''' Colour recorded by Highlight and put back, then cleared, by RevertHighlighting.
    ''' </summary>
    Private _originalBackColor As String

    Sub New()
        ResetOrgTxtRangePropertyCache()
    End Sub


    ''' <summary>
    ''' Vertical position of the range relative to its first scrollable ancestor; returns the
    ''' Integer default 0 when there is no range or an exception occurs.
    ''' </summary>
    Public ReadOnly Property Top() As Integer
        Get
            Try
                If Me.HTMLTxtRange Is Nothing Then Exit Property
                Dim lFS As mshtml.IHTMLElement2
                Dim lTop As Integer
                Dim lCurrent As Object
                lFS = Me.FirstScrollableParent()
                lCurrent = Me.TableParent
                ' Outside a table, the range's own OffsetTop plus the container's scroll offset is
                ' used, minus the container's top border (clientTop).
                If lCurrent Is Nothing Then
                    Top = lFS.scrollTop + Me.HTMLTxtRange.OffsetTop - lFS.clientTop
                    Exit Property
                End If
                ' Inside a table, offsetTop values are summed up the offsetParent chain until the
                ' element with the scroll container's sourceIndex is reached. For example, table
                ' 40 plus parent 100 gives 140, and a clientTop of 2 yields 138.
                lTop = lCurrent.offsetTop
                lCurrent = lCurrent.offsetParent
                While lFS.sourceIndex <> lCurrent.sourceIndex
                    lTop = lTop + lCurrent.offsetTop
                    lCurrent = lCurrent.offsetParent
                    ' Stops the climb when the chain ends (Nothing or DBNull) or an element is its
                    ' own offsetParent, so the loop cannot run forever.
                    If lCurrent Is Nothing OrElse DBNull.Value.Equals(lCurrent) OrElse lCurrent Is lCurrent.offsetParent Then
                        Exit While
                    End If
                End While
                Top = lTop - lFS.clientTop
            Catch ex As Exception
                Logger.LogError(ex)
                'Default
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Horizontal counterpart of Top, with the same table and non-table branches using offsetLeft,
    ''' scrollLeft and clientLeft.
    ''' </summary>
    Public ReadOnly Property Left_Renamed() As Integer
        Get
            Try
                If Me.HTMLTxtRange Is Nothing Then Exit Property
                Dim lFS As mshtml.IHTMLElement2
                Dim lLeft As Integer
                Dim lCurrent As Object
                lFS = Me.FirstScrollableParent()
                lCurrent = Me.TableParent
                If lCurrent Is Nothing Then
                    Left_Renamed = Me.HTMLTxtRange.OffsetLeft + lFS.scrollLeft - lFS.clientLeft
                    Exit Property
                End If
                lLeft = lCurrent.offsetLeft
                lCurrent = lCurrent.offsetParent
                While lFS.sourceIndex <> lCurrent.sourceIndex
                    lLeft = lLeft + lCurrent.offsetLeft
                    lCurrent = lCurrent.offsetParent
                    If lCurrent Is Nothing OrElse DBNull.Value.Equals(lCurrent) OrElse lCurrent Is lCurrent.offsetParent Then
                        Exit While
                    End If
                End While
                Left_Renamed = lLeft - lFS.clientLeft
            Catch ex As Exception
                Logger.LogError(ex)
                'Default
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Returns the enclosing table through rTable, with False when the range is not in a table or
    ''' on error. Width and colour are filled from the table only when the caller passes them empty,
    ''' so preset values are kept.
    ''' </summary>
    Public Function GetTableBorder(ByRef rTable As mshtml.IHTMLTable, ByRef rWidth As String, ByRef rColor As String) As Boolean

        Try
            rTable = Me.TableElement()
            If rTable Is Nothing Then
                Return False
            End If
            If rWidth = "" Then rWidth = rTable.border
            If rColor = "" Then rColor = rTable.borderColor
            Return True
        Catch ex As Exception
            Logger.LogError("Failed to get table border", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps findText so that any COM exception is reported as "not found"; DebuggerStepThrough
    ''' keeps the debugger from stepping into it.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Function TryFindText(ByVal vDMTR As FenraLio.iDMTextRange, ByVal vString As String, ByVal vSearchScope As Integer, ByVal vFlags As Integer) As Boolean
        Try
            Return vDMTR.HTMLTxtRange.findText(vString, vSearchScope, vFlags)
        Catch ex As Exception
            Return False
        End Try
    End Function

    '*******************************************************************************
    'FindNumericValue
    '
    'Description: 
    'Note that after this function is called, we need to use FoundText to see if
    'there are actually any text. This allow us to distinguish an empty text range 
    'from a range with no valid text, such as all non-numerical characters.
    '*******************************************************************************
    Public Function FindNumericValue(Optional ByVal vReverse As Boolean = False,
                                Optional ByVal vCurrencyOnly As Boolean = False,
                                Optional ByVal vIgnoreUnit As Boolean = False,
                                Optional ByVal vLimitInSameParagraphOrTable As Boolean = False) As Boolean

        Try

            Dim lNextNumericKeyword As String
            Dim lSearchScope As Integer
            Dim lTextToSearch As String
            Dim lDMTR As iDMTextRange
            Dim lCurrentIsNumericLabel As Boolean
            Dim lTRLen As Integer
            'info for range limitation
            Dim lCellParagraph As IHTMLElement = Nothing
            Dim lCellParagraphExists As Boolean
            Dim lCellTable As IHTMLTable = Nothing
            Dim lCellTableExists As Boolean
            Dim lCurrentDMHTMLPage As cDMHTMLPage
            Dim lOriginalDMTR As iDMTextRange = Nothing

            ' The reference range is the page's SelectedDMTR, else its HighlightedDMTR. If neither
            ' yields a paragraph or a table, the search fails before any text is examined.
            If vLimitInSameParagraphOrTable Then
                lCurrentDMHTMLPage = Me.gDMBHO.ActiveDMHTMLPage
                If (Not lCurrentDMHTMLPage Is Nothing) Then
                    If (Not lCurrentDMHTMLPage.SelectedDMTR Is Nothing) Then
                        lOriginalDMTR = lCurrentDMHTMLPage.SelectedDMTR
                    ElseIf (Not lCurrentDMHTMLPage.HighlightedDMTR Is Nothing) Then
                        lOriginalDMTR = lCurrentDMHTMLPage.HighlightedDMTR
                    End If
                End If
                If (Not lOriginalDMTR Is Nothing) Then
                    lCellParagraph = lOriginalDMTR.ParagraphElement()
                    lCellTable = lOriginalDMTR.TableElement()
                    lCellParagraphExists = (Not lCellParagraph Is Nothing)
                    lCellTableExists = (Not lCellTable Is Nothing)
                End If
                If Not (lCellParagraphExists Or lCellTableExists) Then
                    Return False
                End If
            End If

            If HTMLTxtRange Is Nothing Then
                Return False
            End If
            Dim lTR As IHTMLTxtRange
            ' All moves happen on a duplicate; the instance's own range is replaced only on
            ' success.
            lTR = HTMLTxtRange.duplicate()
            Dim lIsCurrencyValue As Boolean
            Do
                ' Skips leading characters with code above 128 so the keyword search starts on
                ' plain text.
                RemoveLeadingUnicodeCharacters(lTR)
                lTRLen = Len(lTR.text)
                lNextNumericKeyword = FindNumericalKeyword(lTR.text, vReverse, True)
                If lNextNumericKeyword = "" Then
                    Return False
                End If

                ' A negative scope makes findText search backwards. For example, 30 characters of
                ' text in reverse gives -30.
                lSearchScope = IIf(vReverse, -Len(lTR.text), Len(lTR.text))
                lTextToSearch = lTR.text
                Dim lFound As Boolean = lTR.findText(lNextNumericKeyword, lSearchScope, 0)
                ' Treated as a hard failure only when findText returned False and left the range's
                ' text and length unchanged.
                If Not lFound And lTR.text = lTextToSearch And Len(lTR.text) = lTRLen Then
                    Logger.LogError("lTR.findText failed when searching keyword:[" & lNextNumericKeyword & "] within text context:[" & Mid(lTextToSearch, 1, 100) & "...]")
                    Return False
                End If

                'check if the new textrange is in the cell element we want to limit in selection
                If vLimitInSameParagraphOrTable Then
                    ' Wraps the candidate so its paragraph and table can be compared with the
                    ' reference range; a paragraph limit takes precedence over a table limit.
                    lDMTR = mHTML.NewDMTextRange(Me.gDMBHO, lTR, Nothing, -1, -1)
                    If lCellParagraphExists Then
                        ' Paragraphs match by equal innerText, not by identity; the empty Then
                        ' branch lets a match continue.
                        If Not lDMTR.ParagraphElement() Is Nothing AndAlso lDMTR.ParagraphElement().innerText = lCellParagraph.innerText Then

                        Else
                            Return False
                        End If

                    ElseIf lCellTableExists Then
                        'even though there i no limit reason on row, we still leave it in the 
                        'parameter in order make function calls less premature
                        If lDMTR.TableElement() Is Nothing Then
                            Return False
                        ElseIf Not (Not (lDMTR.TableElement Is Nothing) AndAlso Not (lCellTable Is Nothing) AndAlso Not (lDMTR.TableElement.tHead Is Nothing) AndAlso lDMTR.TableElement.tHead.Equals(lCellTable.tHead)) Then
                            Return False
                        End If
                    End If
                End If
                ' In currency-only mode, a candidate without a leading currency symbol moves the
                ' range past it, and the loop searches again. Otherwise the loop body runs once.
                lIsCurrencyValue = SDMUtilities.Utilities.NumberFormatParser.StartsWithSuppotedCurrencySymbol(lTR, False)

                lCurrentIsNumericLabel = (vCurrencyOnly And Not lIsCurrencyValue)
                If lCurrentIsNumericLabel Then
                    SelectNextTextRange(lTR, vReverse)
                End If
            Loop While vCurrencyOnly And Not lIsCurrencyValue
            ' Unless units are ignored, the end is extended over a trailing unit such as "mm".
            If Not vIgnoreUnit Then
                CheckUnitString(lTR)
            End If
            HTMLTxtRange = lTR
            Return True
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    '*******************************************************************************
    'CheckUnitString
    '
    'Description:
    'Check if the string comes after space is a unit string, such as $, mm, ft and 
    'selects it along with the number.
    '*******************************************************************************
    Private Sub CheckUnitString(ByRef rTR As IHTMLTxtRange)
        Dim lTextCount As Integer
        Dim lFirstNonNumericPos As Integer
        Dim lTextPosToMoved As Integer
        lTextCount = Len(rTR.text)
        'If the textrange length is greater than 25 characters, we call it a word mistake
        lTextPosToMoved = rTR.moveEnd("character", 25)

        lFirstNonNumericPos = mHTML.FirstNonNumericPos(rTR.text, Me.gDMBHO, False)

        If lFirstNonNumericPos > lTextCount + 1 Then
            rTR.moveEnd("character", -lTextPosToMoved - lTextCount - 1 + lFirstNonNumericPos)
        Else
            rTR.moveEnd("character", -lTextPosToMoved)
        End If
    End Sub

    ''' <summary>
    ''' Forward collapses to the end and extends up to 200 sentences ahead. Reverse collapses to the
    ''' start and extends up to 200 sentences back, so the next search covers the text beyond the
    ''' rejected candidate.
    ''' </summary>
    Public Sub SelectNextTextRange(ByRef rTR As IHTMLTxtRange, ByVal vReverse As Boolean)
        Dim lTextPosToMoved As Integer
        rTR.collapse(vReverse)
        lTextPosToMoved = If(Not vReverse, rTR.moveEnd("sentence", 200), rTR.moveStart("sentence", -200))

    End Sub

    Private Sub RemoveLeadingUnicodeCharacters(ByRef rTR As IHTMLTxtRange)
        If Len(rTR.text) = 0 Then
            Exit Sub
        End If
        While AscW(Mid(rTR.text, 1, 1)) > 128
            rTR.moveStart("character", 1)
        End While
    End Sub

    ''' <summary>
    ''' Returns the numeric text found in vText, or "" when FirstNumericPosWithReverseParam reports
    ''' 0 or an error occurs. For example, if the first numeric position is 7 in "Total 1,234 units"
    ''' and FirstNonNumericPos of the remainder is 6, the result is "1,234".
    ''' </summary>
    Private Function FindNumericalKeyword(ByVal vText As String, ByVal vReverse As Boolean, Optional ByVal vIgnoreUnit As Boolean = True) As String
        Dim lFirstNumericPos As Integer
        Dim lFirstNonNumericPos As Integer
        Dim lText As String
        Dim lNumericalKeyword As String

        Try
            lFirstNumericPos = mHTML.FirstNumericPosWithReverseParam(vText, vReverse)
            If lFirstNumericPos = 0 Then
                Return ""
            End If
            lText = Mid(vText, lFirstNumericPos)
            lFirstNonNumericPos = mHTML.FirstNonNumericPos(lText, Me.gDMBHO, vIgnoreUnit)
            lNumericalKeyword = Mid(lText, 1, lFirstNonNumericPos - 1)
            Return lNumericalKeyword
        Catch ex As Exception
            Logger.LogError("Error when searching within: [" & Mid(vText, 1, 10) & "]", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Each match is added, then the working range's start is moved to the match's end and a fresh
    ''' duplicate is searched. Units are ignored. Returns an empty collection when there are no
    ''' numbers and Nothing on error.
    ''' </summary>
    Public Function GetNumericalTextRangeCollection() As Collection
        Try
            Dim lReturnCollection As New Collection
            Dim lDMTR As iDMTextRange
            Dim lRng As iDMTextRange

            lDMTR = Me.Duplicate

            lRng = lDMTR.Duplicate()
            ' Each pass changes only lRng's range (FindNumericValue commits to its own instance),
            ' so lDMTR keeps the unsearched remainder.
            While lRng.FindNumericValue(False, False, True, False)
                lReturnCollection.Add(lRng)
                lDMTR.HTMLTxtRange.setEndPoint("StartToEnd", lRng.HTMLTxtRange)
                lRng = lDMTR.Duplicate()
            End While

            Return lReturnCollection
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try

    End Function

    '*******************************************************************************
    'Duplicate
    '*******************************************************************************
    Public Shadows Function Duplicate() As ITextRange Implements ITextRange.Duplicate

        Try
            Return mHTML.NewDMTextRange(Me.gDMBHO, Me.HTMLTxtRange.duplicate, Nothing, -1, -1)
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    '*******************************************************************************
    'GetTableCellContext
    '
    'Description: Return a table cell context in the form of "table name+column head+row head"
    '*******************************************************************************
    Private Function GetTableCellContext() As String
        Dim lHTMLTable As IHTMLTable
        Dim lRowIndex As Integer
        Dim lCellIndex As Integer

        Try
            lHTMLTable = TableElement()
            lRowIndex = RowElement.rowIndex
            lCellIndex = CellElement.cellIndex

            Return mTable.GetContextFromHTMLTableCell(lHTMLTable, lRowIndex, lCellIndex, Me.gDMBHO)
        Catch ex As Exception
            Logger.LogError(ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks at the first character of the range. Digits, "$", "." and "," count immediately, and
    ''' "-" counts when ExportNegative is on. Parentheses count only with ExportNegative and a
    ''' numeric paired string. Anything else falls through to a word check for "million" or
    ''' "billion", which also sets rOnScaleFactor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Public Overloads Function OnNumericValue(Optional ByRef rOnScaleFactor As Boolean = False) As Boolean
        Dim lOrgTextLength As Integer
        Dim lNumericValueString As String
        On Error GoTo ErrHand
        OnNumericValue = False
        Dim lDupRng As IHTMLTxtRange

        If HTMLTxtRange Is Nothing Then Exit Function
        lDupRng = HTMLTxtRange.duplicate()
        If lDupRng Is Nothing Then Exit Function
        lDupRng.collapse(True)
        lDupRng.moveEnd("character", 1)
        Select Case lDupRng.text
            Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "$", ".", ","
                OnNumericValue = True
                Exit Function
            Case "-"
                'Only return true if export negative is on
                If Me.gDMBHO.ExportNegative = True Then
                    OnNumericValue = True
                    Exit Function
                End If
            Case "(", ")"
                'Get paired parenthesis string into lRng and return true if 
                'it is a numeric value and export negative option is ON
                If Me.gDMBHO.ExportNegative = True Then
                    If lDupRng.text = "(" Then
                        'Search for ")" after the text range
                        If lDupRng.findText(")", 15) Then
                            lDupRng.setEndPoint("StartToStart", HTMLTxtRange)
                        Else 'Don't find matching ")" no-op
                            Exit Function
                        End If
                    Else
                        'Search for "(" before the text range
                        If lDupRng.findText("(", -15) Then
                            ' After finding "(" within 15 characters behind, the end is set to the
                            ' range end and one character more so the ")" is included.
                            lDupRng.setEndPoint("EndToEnd", HTMLTxtRange)
                            lDupRng.moveEnd("character", 1)
                        Else
                            Exit Function
                        End If
                    End If
                    'Attempt to get numeric value string, returns empty string if not numeric
                    lNumericValueString = NumericStringWithParenthesis(lDupRng.text, lOrgTextLength)
                    If lNumericValueString <> "" Then
                        OnNumericValue = True
                    End If
                End If
                Exit Function
            Case " " ' keep advancing text range over spaces
                ' Advances the instance's own range past the space, moving it if collapsed or
                ' trimming its start otherwise. The copy then moves to the next character.
                If Me.HTMLTxtRange.text = "" Then
                    Me.HTMLTxtRange.move("character", 1)
                Else
                    Me.HTMLTxtRange.moveStart("character", 1)
                End If
                lDupRng.move("character", 1)

                lDupRng.moveEnd("character", 1)
        End Select

        lDupRng.expand("word")
        Dim numLabel As String = lDupRng.text
        ' Expanding to a word can take a trailing space, which is removed before the comparison.
        If Microsoft.VisualBasic.Right(numLabel, 1) = " " Then
            numLabel = DMVBLibB.iString.Chop(numLabel, 1)
        End If

        Select Case LCase(numLabel)
            Case "million", "billion"
                rOnScaleFactor = True
                Return True

        End Select

        Exit Function

ErrHand:
        Logger.LogWarning("Failed to handle OnNumericValue event for text range due to: " & Err.Description)
        Exit Function
    End Function

    ''' <summary>
    ''' Untyped, so the result is an Object. It delegates to NumberFormatParser on the held range
    ''' and returns False on error.
    ''' </summary>
    Function StripCurrencyUnit()
        Try
            StripCurrencyUnit = SDMUtilities.Utilities.NumberFormatParser.TryStripCurrencyUnit(Me.HTMLTxtRange)
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as StripCurrencyUnit, checking for a trailing percentage symbol.
    ''' </summary>
    Function EndsWithPercentage()
        Try
            EndsWithPercentage = SDMUtilities.Utilities.NumberFormatParser.EndsWithPercentageSymbol(Me.HTMLTxtRange, True)
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    Public ReadOnly Property CultureDependentContent As String Implements ITextRange.CultureDependentContent
        Get
            Return Me.InnerText
        End Get
    End Property
    ''' <summary>
    ''' Saves the current background before overwriting it. A second call before RevertHighlighting
    ''' would record the highlight colour as the original. When table structure is requested, the
    ''' text is also registered with the host.
    ''' </summary>
    Public Overloads Sub Highlight(ByVal highlightColor As String, ByVal shouldHighlightTableStructure As Boolean) _
        Implements ITextRange.Highlight
        Try

            _originalBackColor = Me.BackColor
            Me.BackColor = highlightColor
            If (shouldHighlightTableStructure) Then ' Should we always highlight table structure?
                Me.HighlightTableStructure()
                gDMBHO.SetHighlightedDMTRStr(Me.InnerText, True)
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only another iDMTextRange can overlap; any other ITextRange gives False.
    ''' </summary>
    Public Overloads Function Overlaps(textRange As ITextRange) As Boolean Implements ITextRange.Overlaps
        If (TypeOf (textRange) Is iDMTextRange) Then
            Return Me.Overlaps(TryCast(textRange, iDMTextRange))
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Always scrolls to the two-fifths-down position, whatever option is passed.
    ''' </summary>
    Public Shadows Sub ScrollIntoView(ByVal scrollOption As mHTML.dmSrollIntoViewOption) Implements ITextRange.ScrollIntoView
        Me.DMScrollIntoView2(scrollOption, mHTML.dmScrollIntoViewPos.dmTwoFifthsDown)
    End Sub

    ''' <summary>
    ''' Different implementations of ITextRange are never equal.
    ''' </summary>
    Public Overloads Function IsEqual(ByVal textRange As ITextRange) As Boolean Implements ITextRange.IsEqual
        Try
            If (TypeOf (textRange) Is iDMTextRange = False) Then
                Return False
            Else
                Return Me.IsEqual(TryCast(textRange, iDMTextRange))
            End If
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the saved colour after restoring it, so a repeated call sets BackColor to "".
    ''' </summary>
    Public Sub RevertHighlighting() Implements ITextRange.RevertHighlighting
        Try

            Me.BackColor = _originalBackColor
            _originalBackColor = ""
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the saved border only if settings were saved and the range is still inside a table;
    ''' the saved flag is left unchanged.
    ''' </summary>
    Public Sub RevertTableBorderHighlighting() Implements ITextRange.RevertTableBorderHighlighting
        Try
            If (TableSavedBorderSettings = False) Then
                Exit Sub
            Else
                Dim hTable As IHTMLTable = Me.TableElement
                If (hTable Is Nothing) Then
                    Exit Sub
                Else
                    Me.SetTableBorder(hTable, Me.TableOriginalBorderWidth, Me.TableOriginalBorderColor)
                End If
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Public ReadOnly Property IsSingleRange As Boolean Implements ITextRange.IsSingleRange
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Row context is the cleaned text of the row's first cell (index 0); returns "" when that cell
    ''' is missing or the range is not in a row.
    ''' </summary>
    Public ReadOnly Property RowContext As String Implements DMLinkLibB.IDMTableCellTextRange.RowContext
        Get
            Try
                Dim leftMostCell As mshtml.IHTMLTableCell = TryCast(Me.RowElement.cells.item(0), mshtml.IHTMLTableCell)

                If (leftMostCell Is Nothing) Then
                    Logger.LogWarning("Failed to get left most cell in the row. No Row context will be written.")
                    Return ""
                Else
                    Return DMLinkLibB.iDMTable.CleanStringForContext(mHTML.NewDMTextRange(Me.gDMBHO, Nothing, leftMostCell, -1, -1).InnerText)
                End If


            Catch ex As Exception
                Logger.LogError(ex)
                Return ""
            End Try
        End Get
    End Property
End Class
