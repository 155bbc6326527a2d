' Recognises how a number is dressed in cell or page text and compares pieces of a formula with
' linked values. CurrencySymbols and FootnoteSymbols read a user setting on their first call and
' keep the result in Static locals, and NumberFormatDesignators builds on the currency list.
' CouldBeLeftPartOfNumber and CouldBeRightPartOfNumber scan the text on each side of a number
' character by character. When a style is passed and the scan succeeds, they set its number type,
' the type's character and its sign. IsValidNumber strips the sign, one currency symbol and a
' percent sign, then parses the rest with Double.TryParse.
Imports System.Xml.Linq
Imports GaldaTro.iFormula
Imports SDMUtilities

Partial Public Class iParseLib
    Private Function CurrencySymbols() As String
        ' Static locals are kept for each instance, so the setting is read once per parser
        ' instance. A later change to the setting is not seen by that instance.
        Static symbolsLoaded As Boolean
        Static symbols As String
        If symbolsLoaded Then Return symbols
        symbols = GetBasicSetting("CurrencySymbols")
        ' An empty setting falls back to the built-in list "$£¥€".
        If symbols = "" Then symbols = DefaultCurrencySymbols
        symbolsLoaded = True
        Return symbols
    End Function

    '  add footnotes and superscripts options
    Private Function FootnoteSymbols() As String
        Static symbolsLoaded As Boolean
        Static symbols As String
        If symbolsLoaded Then Return symbols
        symbols = GetBasicSetting("FootnoteSymbols")
        If symbols = "" Then symbols = DefaultFootnoteSymbols
        symbolsLoaded = True
        Return symbols
    End Function

#Region "Constants"

    Const MultipleSymbols As String = "x"
    Const PercentSymbols As String = "%"
    Const BPPostfixSymbols As String = "bp"
    ''' <summary>
    ''' These defaults are also what IsFootnoteChar and GetNumberFormatType test against, whatever
    ''' the settings hold.
    ''' </summary>
    Const DefaultFootnoteSymbols As String = "*§†‡"
    Const DefaultCurrencySymbols As String = "$£¥€"

#End Region

#Region "PublicMethods"

    Public Function PartsAreEquivalent(formulaPiece As FmlaPiece,
        linkedPartValue As String) As Boolean
        Dim formulaString As String
        ' For a negative linked value, the piece's preceding operator is put back in front.
        ' Example: piece "5" with operator "-" against "-5" gives "-5", and both are then numeric.
        If linkedPartValue.StartsWith("-") Then
            formulaString = (formulaPiece.PrecedingOperator & formulaPiece.ThePiece)
        Else
            formulaString = formulaPiece.ThePiece
        End If
        ' Both numeric: NumberFormatParser decides. Otherwise, a piece that parses as a number
        ' with a unit and shows back exactly as written counts as equivalent; failing that,
        ' StringsAreMappable decides.
        If IsNumeric(formulaString) And IsNumeric(linkedPartValue) Then
            Return Utilities.NumberFormatParser.NumbersAreMappable(
                formulaString, linkedPartValue)
        Else
            Dim originalValue = New DMUtilities.SDM.NumberWithUnit()
            If DMUtilities.
                     SDM.NumberWithUnit.TryParse(formulaString, originalValue) Then
                If originalValue.DisplayValue.ToString().Equals(formulaString) Then Return True
            End If

            Return oDMVBLib.iString.StringsAreMappable(formulaString, linkedPartValue)
        End If

    End Function

    ''' <summary>Returns true if the text is empty or consists of whitespace only</summary>
    Public Function IsWhitespace(vTestString As String) As Boolean
        ' True for any run of blanks, such as the single space that the scans below test.
        IsWhitespace = vTestString.Trim().Length = 0
    End Function

    Private Function NumberFormatDesignators() As String
        ' With the default symbols this is "$£¥€%x".
        NumberFormatDesignators = CurrencySymbols & PercentSymbols _
            & MultipleSymbols
    End Function

    Public Function ContainsNumberFormatDesignator(vText As String, _
            Optional ByRef rNumberType As iDMStyle.dmStyleNumberType _
            = iDMStyle.dmStyleNumberType.dmNumberTypeGeneral, _
            Optional ByRef rDesignator As String = "") As Boolean
        ContainsNumberFormatDesignator = False
        Const vWholeTextOffset As Integer = 1
        ' This looks for vText inside the designator list, so it answers for one character at a
        ' time. Text comparison makes "X" match "x" at position 6. An empty vText is found at
        ' position 1, which is the first currency symbol.
        Dim designatorPos = InStr(vWholeTextOffset, NumberFormatDesignators,
            vText, CompareMethod.Text)
        If designatorPos > 0 Then
            'return false if there is more than one instance of a designator
            If InStr(designatorPos + 1, vText, NumberFormatDesignators,
               CompareMethod.Text) = 0 Then
                ContainsNumberFormatDesignator = True
                ' rNumberType is an enum, a value type, so this test always passes and both
                ' outputs are set whenever a designator is found.
                If Not IsNothing(rNumberType) Then
                    ' The designator is taken from the list, in the list's case, so an input "X"
                    ' hands back "x" and GetNumberFormatType maps it to Multiple.
                    rDesignator = Mid(NumberFormatDesignators, designatorPos, 1)
                    rNumberType = GetNumberFormatType(rDesignator)
                End If
            End If
        End If
        Return ContainsNumberFormatDesignator
    End Function

    Public Function CouldBeLeftPartOfNumber(vText As String,
            Optional vStyle As iDMStyle = Nothing) As Boolean
        CouldBeLeftPartOfNumber = False
        Dim vTestChar As String
        Dim vNumTypeString As String = ""
        Dim locAlreadyHasPlusOrMinus As Boolean
        Dim locAlreadyHasLeftParen As Boolean
        Dim locAlreadyHasCurrencySymbol As Boolean
        ' The Short counter limits the text to 32767 characters; longer text overflows.
        For ctr As Short = 1 To Len(vText)
            vTestChar = Mid(vText, ctr, 1)
            If Not (IsWhitespace(vTestChar)) Then
                ' At most one currency symbol is allowed; a second one returns False.
                If InStr(1, CurrencySymbols, vTestChar, _
                          CompareMethod.Text) _
                    <> 0 Then
                    'only allow one curr symbol
                    If locAlreadyHasCurrencySymbol Then Exit Function
                    locAlreadyHasCurrencySymbol = True
                    vNumTypeString = vTestChar
                ElseIf IsMinusSign(vTestChar) _
                        Or vTestChar = "(" Then
                    'only allow one + or - sign, and if we have a paren then
                    'must not have a sign
                    If locAlreadyHasPlusOrMinus _
                            Or locAlreadyHasLeftParen Then Exit Function
                    ' A minus sign is recorded under the paren flag too, so "-" and "(" both mark
                    ' the style negative. Any second sign, paren or "+" fails. Example: "$(" gives
                    ' Currency, "$", negative.
                    locAlreadyHasLeftParen = True
                    locAlreadyHasPlusOrMinus = True
                ElseIf vTestChar = "+" Then
                    If locAlreadyHasPlusOrMinus Then Exit Function
                    locAlreadyHasPlusOrMinus = True
                Else : Exit Function
                End If
            End If
        Next
        ' Reached only when every non-blank character was accepted, so empty or blank text also
        ' counts as a possible left part.
        CouldBeLeftPartOfNumber = True
        If Not (vStyle Is Nothing) Then
            If locAlreadyHasCurrencySymbol Then
                vStyle.NumberType =
                   iDMStyle.dmStyleNumberType.dmNumberTypeCurrency
                vStyle.NumberTypeChar = vNumTypeString
            End If
            If locAlreadyHasLeftParen Then vStyle.IsNegative = True
        End If
    End Function

    Public Function CouldBeRightPartOfNumber(vText As String,
            Optional vStyle As iDMStyle = Nothing) As Boolean
        CouldBeRightPartOfNumber = False
        Dim vTestChar As String
        Dim vNumTypeString As String = ""
        Dim locAlreadyHasRightParen As Boolean, _
            locAlreadyHasNumFmtDesignator As Boolean
        Dim locFoundNumType As iDMStyle.dmStyleNumberType
        For ctr As Short = 1 To Len(vText)
            vTestChar = Mid(vText, ctr, 1)
            If Not (IsWhitespace(vTestChar)) Then
                ' At most one ")" is allowed on the right.
                If vTestChar = ")" Then
                    If locAlreadyHasRightParen Then Exit Function
                    locAlreadyHasRightParen = True
                ElseIf ContainsNumberFormatDesignator(vTestChar, locFoundNumType, vNumTypeString) Then
                    ' A currency sign is refused on the right, as is a second "%" or "x". Example:
                    ' "%)*" passes as Percent and negative, while "$" fails.
                    If locAlreadyHasNumFmtDesignator Or locFoundNumType _
                            = iDMStyle.dmStyleNumberType.dmNumberTypeCurrency _
                            Then Exit Function
                    locAlreadyHasNumFmtDesignator = True
                ElseIf Not IsFootnoteChar(vTestChar) Then
                    Exit Function
                End If
            End If
        Next
        CouldBeRightPartOfNumber = True
        If Not (vStyle Is Nothing) Then
            If locAlreadyHasNumFmtDesignator Then
                vStyle.NumberType = locFoundNumType
                vStyle.NumberTypeChar = vNumTypeString
            End If
            If locAlreadyHasRightParen Then vStyle.IsNegative = True
        End If
    End Function

#End Region


    ''' <summary>
    ''' The number type that a designator marks: a currency sign, "%", "x" (a multiple) or "bp".
    ''' </summary>
    Private Shared Function GetNumberFormatType(ByVal vDesignator As String) As iDMStyle.dmStyleNumberType
        If String.IsNullOrEmpty(vDesignator) Then Return iDMStyle.dmStyleNumberType.dmNumberTypeGeneral
        ' Currency is tested only against the default symbols, so a symbol that appears only in
        ' the setting maps to General here.
        If DefaultCurrencySymbols.Contains(vDesignator) Then Return iDMStyle.dmStyleNumberType.dmNumberTypeCurrency
        If PercentSymbols = vDesignator Then Return iDMStyle.dmStyleNumberType.dmNumberTypePercent
        ' "x" and "bp" match in either case; "%" must match exactly.
        If MultipleSymbols.Equals(vDesignator, StringComparison.OrdinalIgnoreCase) Then Return iDMStyle.dmStyleNumberType.dmNumberTypeMultiple
        If BPPostfixSymbols.Equals(vDesignator, StringComparison.OrdinalIgnoreCase) Then Return iDMStyle.dmStyleNumberType.dmNumberTypebp
        Return iDMStyle.dmStyleNumberType.dmNumberTypeGeneral
    End Function

    ''' <summary>
    ''' A hyphen, an en or em dash, or the minus sign.
    ''' </summary>
    Private Shared Function IsMinusSign(ByVal vChar As String) As Boolean
        Return vChar = "-" OrElse vChar = ChrW(&H2013) OrElse vChar = ChrW(&H2014) OrElse vChar = ChrW(&H2212)
    End Function

    Private Shared Function IsFootnoteChar(ByVal vChar As String) As Boolean
        Return Not String.IsNullOrEmpty(vChar) AndAlso DefaultFootnoteSymbols.Contains(vChar)
    End Function

    ''' <summary>A date in the current culture (a year alone is not one).</summary>
    Public Function IsValidDate(vText As String) As Boolean
        Dim lDate As Date
        ' Text of four characters or fewer is rejected before parsing, so "2021" is not a date,
        ' while "Jan 2021" can be one.
        Return Trim(vText).Length > 4 AndAlso Date.TryParse(vText, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.AllowWhiteSpaces, lDate)
    End Function

    ''' <summary>
    ''' A number as a cell shows it: digits with separators, a currency sign before, "%" after,
    ''' "-" or parentheses for negatives. rStyle, when given, is told the sign and the kind of number.
    ''' </summary>
    Public Function IsValidNumber(vText As String, Optional vAllowFootnotes As Boolean = False, Optional vCulture As Globalization.CultureInfo = Nothing, Optional rStyle As iDMStyle = Nothing) As Boolean
        Dim lText = Trim(vText)
        If lText = "" Then Return False
        ' "-5" is negative. "(5" is not, since the parens must close at the end, yet trimming
        ' still lets it parse as 5.
        Dim lNegative = lText.StartsWith("-") OrElse (lText.StartsWith("(") AndAlso lText.EndsWith(")"))
        ' Trim removes every leading and trailing paren, minus and space. Example: " (€1,234) "
        ' becomes "€1,234".
        lText = lText.Trim("("c, ")"c, "-"c, " "c)
        ' Only one leading symbol from the configured currency list is stripped, so "€1,234"
        ' becomes "1,234".
        Dim lCurrency = lText <> "" AndAlso InStr(CurrencySymbols(), Left(lText, 1)) > 0
        If lCurrency Then lText = Mid(lText, 2)
        Dim lPercent = lText.EndsWith(PercentSymbols)
        If lPercent Then lText = Left(lText, Len(lText) - 1)
        Dim lNumber As Double
        ' NumberStyles.Number accepts group separators and decimals in the given culture, or the
        ' current one when none is given, so with de-DE "1.234,5" parses.
        If Not Double.TryParse(lText, Globalization.NumberStyles.Number, If(vCulture, Globalization.CultureInfo.CurrentCulture), lNumber) Then Return False
        If rStyle IsNot Nothing Then
            rStyle.IsNegative = lNegative
            If lCurrency Then rStyle.NumberType = iDMStyle.dmStyleNumberType.dmNumberTypeCurrency
            ' Percent is set after currency, so "$5%" ends up as Percent.
            If lPercent Then rStyle.NumberType = iDMStyle.dmStyleNumberType.dmNumberTypePercent
        End If
        Return True
    End Function

    ''' <summary>
    ''' As IsValidNumber, also handing back the number without its sign, currency and percent
    ''' (rFixedNumberText) and the text as it stands, trimmed (rDecoratedText).
    ''' </summary>
    Public Function IsValidNumber(vText As String, ByRef rFixedNumberText As String, ByRef rDecoratedText As String, Optional rStyle As iDMStyle = Nothing) As Boolean
        ' The outputs are filled even when the text is not a number. Example: "(€1,234)" gives the
        ' fixed text "1,234" and the decorated text "(€1,234)". Validity then comes from the first
        ' overload with the current culture.
        rDecoratedText = Trim(vText)
        rFixedNumberText = rDecoratedText.Trim("("c, ")"c, "-"c, " "c)
        If rFixedNumberText <> "" AndAlso InStr(CurrencySymbols(), Left(rFixedNumberText, 1)) > 0 Then rFixedNumberText = Mid(rFixedNumberText, 2)
        If rFixedNumberText.EndsWith(PercentSymbols) Then rFixedNumberText = Left(rFixedNumberText, Len(rFixedNumberText) - 1)
        Return IsValidNumber(vText, False, Nothing, rStyle)
    End Function
End Class
