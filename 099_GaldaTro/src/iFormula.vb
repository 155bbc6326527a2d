' Breaks Excel formula text into typed pieces and works with those pieces. ParseCellFormula walks
' the text with one anchored regular expression. It produces FmlaPiece values that keep their
' leading spaces and a 1-based start, so joining them with FormulaPiecesToString gives the text
' back. FunctionPiecesScanner hands out each outer function call, from its name through the
' matching ")", one at a time. FunctionPiecesToParameterPieces or FunctionPiecesToParameterStrings
' then split one such call into its arguments at the list separator. That separator comes from the
' host's international settings when the local form is asked for, so the host must be connected
' first.
Imports Microsoft.Office.Interop
Imports EvtaTra.Extensions

Public Class iFormula
    Public Shared Function IsFormulaEquation(formula As String) As Boolean
        Return Left(formula, 1) = "="
    End Function

    Friend Shared Function FormulaPiecesToString(
                                       formulaPieces As IEnumerable(Of FmlaPiece)) _
                                                                           As String
        ' Nothing gives an empty string; otherwise each piece's toString, its ThePiece text, is
        ' concatenated in order.
        If formulaPieces Is Nothing Then
            Return String.Empty
        Else
            Return String.Concat(formulaPieces)
        End If
    End Function

    Friend Shared Function FunctionPiecesToParameterPieces(
                                 functionPieces As IEnumerable(Of FmlaPiece), _
                             Optional useLocalSeparator As Boolean = True) _
                                                        As FmlaPiece()()
        Dim sep As String = CStr(
            If(useLocalSeparator,
                       HostApp.International(Excel.XlApplicationInternational.xlListSeparator),
               ","))
        If functionPieces Is Nothing Then Throw New ArgumentNullException("functionPieces")

        ' parenLevel is -1 outside the call, 0 directly inside its own parentheses and higher
        ' inside nested ones. Pieces before the opening "(", such as the function name, are
        ' dropped because only levels of 0 or more are collected. Example with sep ",": SUM ( A1 ,
        ' MAX ( B1 , C1 ) ) gives [A1] and [MAX ( B1 , C1 )], since the inner separator sits at
        ' level 1.
        Dim parenLevel As Integer = -1
        Dim paramPieces As New List(Of FmlaPiece)
        Dim paramList As New List(Of FmlaPiece())

        For Each piece In functionPieces
            If piece.ThePiece = "(" Then
                parenLevel += 1
                ' The call's own "(" is not kept; a nested "(" is kept as part of the current
                ' parameter.
                If parenLevel <> 0 Then GoTo contin
                Continue For
            ElseIf piece.ThePiece = ")" Then
                parenLevel -= 1
                ' Back at -1 means the call's closing ")" was reached. The last parameter is added
                ' only if it is not empty, so F() gives no parameters, and the scan stops here,
                ' ignoring any later pieces.
                If parenLevel = -1 Then
                    If paramPieces.Count > 0 Then
                        paramList.Add(paramPieces.ToArray)
                        GoTo contin1
                    End If
                    Exit For
                End If
            End If

contin:
            ' Separators are matched on ThePiece exactly as it stands, and they end a parameter
            ' only at level 0; nested ")" pieces also fall through to here and are kept.
            If (parenLevel = 0) AndAlso (piece.ThePiece = sep) Then
                paramList.Add(paramPieces.ToArray)
                paramPieces.Clear()
            Else
                If (parenLevel >= 0) Then
                    paramPieces.Add(piece)
                End If
            End If

        Next
contin1:
        Return paramList.ToArray
    End Function

    Friend Shared Function FunctionPiecesToParameterStrings(
                                 functionPieces As IEnumerable(Of FmlaPiece), _
                             Optional useLocalSeparator As Boolean = True) _
                                                        As String()
        ' Each parameter's pieces are joined back to text, keeping their own spacing.
        Dim paramStrings = New List(Of String)
        For Each paramPieces In FunctionPiecesToParameterPieces(functionPieces,
                                                                useLocalSeparator)
            paramStrings.Add(FormulaPiecesToString(paramPieces))
        Next
        Return paramStrings.ToArray
    End Function


    ''' <summary>
    ''' \G pins each match to the position passed to Match, so no characters are skipped. The
    ''' alternatives are tried in order: quoted text, error literals, a name followed by "(" as a
    ''' function, then ranges before values and keys. So 1:3 is a row range and A1 a range, not a
    ''' number or a name. The lookahead after a range makes A1B read as a name rather than range A1
    ''' followed by B. Leading whitespace is part of every match.
    ''' </summary>
    Private Shared ReadOnly PieceParser As New Text.RegularExpressions.Regex(
        "\G(?<space>\s*)(?:" &
        "(?<text>""(?:[^""]|"""")*"")" &
        "|(?<error>#(?:NULL!|DIV/0!|VALUE!|REF!|NAME\?|NUM!|N/A|SPILL!|CALC!|GETTING_DATA))" &
        "|(?<function>(?:_xlfn\.)?[A-Za-z_][A-Za-z0-9_.]*)(?=\s*\()" &
        "|(?<range>(?:(?:'(?:[^']|'')+'|\[[^\]]+\][^!(),;]*|[A-Za-z_][A-Za-z0-9_.]*)!)?(?:\$?[A-Za-z]{1,3}\$?\d+(?::\$?[A-Za-z]{1,3}\$?\d+)?|\$?[A-Za-z]{1,3}:\$?[A-Za-z]{1,3}|\$?\d+:\$?\d+|R(?:\[-?\d+\]|\d+)?C(?:\[-?\d+\]|\d+)?(?::R(?:\[-?\d+\]|\d+)?C(?:\[-?\d+\]|\d+)?)?|R(?:\[-?\d+\]|\d+)|C(?:\[-?\d+\]|\d+))(?![A-Za-z0-9_(]))" &
        "|(?<value>(?:\d+\.?\d*|\.\d+)(?:[Ee][+-]?\d+)?|TRUE\b|FALSE\b)" &
        "|(?<key>(?:'(?:[^']|'')+'|\[[^\]]+\][^!(),;]*|[A-Za-z_\\][A-Za-z0-9_.\\]*)(?:![A-Za-z_\\][A-Za-z0-9_.\\]*)?(?:\[[^\]]*\])?)" &
        "|(?<operator><>|<=|>=|[-+*/^&=<>%:(),;{}!]))",
        Text.RegularExpressions.RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Splits a cell's formula into its pieces: functions (the name, then "(" ... ")"), ranges (A1
    ''' or R1C1, on another sheet or workbook too), values (numbers, TRUE, FALSE), text in quotes,
    ''' names (object keys) and operators, "(", ")" and separators. Each piece keeps the spaces
    ''' before it, so the pieces join back to the formula, unless vTrimPieces. The separator is the
    ''' user's list separator when vUseLocalSeparator, else ",". Each piece names the operator
    ''' before it (upper case, no spaces).
    ''' </summary>
    Public Shared Sub ParseCellFormula(vFormula As String, ByRef rFmlaPieces() As FmlaPiece, vUseLocalSeparator As Boolean, vTrimPieces As Boolean)
        Dim sep As String = If(vUseLocalSeparator, CStr(HostApp.International(Excel.XlApplicationInternational.xlListSeparator)), ",")
        Dim pieces As New List(Of FmlaPiece)
        Dim precedingOperator As String = ""
        Dim position As Integer = 0
        ' A Nothing formula is treated as empty and yields an empty array.
        vFormula = If(vFormula, "")
        While position < vFormula.Length
            Dim match = PieceParser.Match(vFormula, position)
            ' StartPos is 1-based and points at the piece's leading spaces, not at its first
            ' visible character.
            Dim piece As New FmlaPiece With {.StartPos = position + 1, .PrecedingOperator = precedingOperator}
            If Not match.Success Then
                ' A character that starts no piece (or trailing spaces) stands alone, as an operator.
                piece.ThePiece = vFormula.Substring(position)
                ' When the rest trims to empty, only trailing spaces remain; they become one final
                ' piece instead of being lost.
                If piece.ThePiece.Trim() <> "" Then piece.ThePiece = piece.ThePiece.Substring(0, 1)
                piece.IsOperator = True
            Else
                piece.ThePiece = match.Value
                piece.IsSimpleText = match.Groups("text").Success
                piece.IsFunction = match.Groups("function").Success
                piece.IsRange = match.Groups("range").Success
                ' A value-group match that IsNumeric rejects sets none of the flags, so it ends up
                ' marked as an operator, as do error literals such as #N/A.
                piece.IsValue = match.Groups("value").Success AndAlso IsNumeric(match.Groups("value").Value)
                piece.IsObjectKey = match.Groups("key").Success
                piece.IsOperator = Not (piece.IsSimpleText OrElse piece.IsFunction OrElse piece.IsRange OrElse piece.IsValue OrElse piece.IsObjectKey)
            End If
            ' The position moves by the untrimmed length before any trimming, so trimming cannot
            ' shift later matches.
            position += piece.ThePiece.Length
            If vTrimPieces Then piece.ThePiece = piece.ThePiece.Trim()
            If piece.IsOperator Then
                Dim op = piece.ToTrimmedUpperString()
                ' The local separator is recorded as ",", so callers see one form. Example
                ' "=A1+SUM(B1;C1)" with ";" as separator: A1 gets "=", SUM gets "+", B1 gets "("
                ' and C1 gets ",".
                precedingOperator = If(op = sep, ",", op)
            Else
                ' Any non-operator piece clears it, so only a piece directly after an operator
                ' carries one.
                precedingOperator = ""
            End If
            pieces.Add(piece)
        End While
        rFmlaPieces = pieces.ToArray()
    End Sub

    Public Structure FmlaPiece

        Public ThePiece As String
        Public StartPos As Integer
        Public IsOperator As Boolean
        Public IsFunction As Boolean
        Public IsRange As Boolean
        Public IsObjectKey As Boolean
        Public IsValue As Boolean
        Public IsSimpleText As Boolean
        Public PrecedingOperator As String '(UCase with no space)

        Friend Function ToTrimmedUpperString() As String
            ' Nothing or empty is returned as it is.
            If String.IsNullOrEmpty(ThePiece) Then Return ThePiece
            Return ThePiece.Trim.ToUpperInvariant
        End Function
        ''' <summary>
        ''' Returns the untrimmed text, which the String.Concat in FormulaPiecesToString uses to
        ''' rebuild the formula.
        ''' </summary>
        Public Overrides Function toString() As String
            Return ThePiece
        End Function
    End Structure

    ''' <summary>
    ''' Example for =SUM(A1,MAX(B1))+LOG(C1): the first NextFunctionPieces returns SUM through its
    ''' ")" with MAX inside it. The second skips ")" and "+" and returns LOG ( C1 ), after which
    ''' HasNextFunction is False.
    ''' </summary>
    Friend Class FunctionPiecesScanner
        Private _formula As List(Of FmlaPiece)
        Private _scannerIndex As Integer = 0
        Private _lastHasFunctionIndex As Integer

        Public Sub New(
              formulaPieces As IEnumerable(Of FmlaPiece))
            If formulaPieces Is Nothing Then Throw New ArgumentNullException(NameOf(formulaPieces))
            ' An empty list is refused, so _formula always has a first piece to read.
            If formulaPieces.Count = 0 Then Throw New ArgumentException(NameOf(formulaPieces))
            _formula = New List(Of FmlaPiece)(formulaPieces)
            ' Computed once; it is -1 when no piece is a function, which makes HasNextFunction
            ' False from the start.
            _lastHasFunctionIndex = FindLastFunctionIndex()
        End Sub

        Private Function FindLastFunctionIndex() As Integer
            For i = _formula.Count - 1 To 0 Step -1
                If _formula(i).IsFunction Then
                    Return i
                End If
            Next
            Return -1
        End Function

        Public ReadOnly Property HasNextFunction As Boolean
            Get
                If (_formula Is Nothing) OrElse (_formula.Count = 0) _
                    OrElse (_scannerIndex > _lastHasFunctionIndex) Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        Public Function NextFunctionPieces() As List(Of FmlaPiece)
            Dim fnPieceList As New List(Of FmlaPiece)
            Dim parenStack As New Stack(Of String)
            Dim inFunction As Boolean = False

            Do
                Dim thisFnPiece = _formula(_scannerIndex)
                ' Pieces before the next function are skipped; the function name itself is added
                ' without touching the stack.
                If (Not inFunction) AndAlso thisFnPiece.IsFunction Then
                    inFunction = True
                    fnPieceList.Add(thisFnPiece)
                ElseIf inFunction Then
                    fnPieceList.Add(thisFnPiece)
                    Dim testOf = thisFnPiece.ToTrimmedUpperString
                    If testOf = "(" Then
                        parenStack.Push(testOf)
                    ElseIf testOf = ")" Then
                        parenStack.Pop()
                    End If
                    ' Leaving here keeps _scannerIndex on the closing ")", so functions nested in
                    ' this call are not returned again; the next call starts by skipping that ")".
                    If parenStack.Count = 0 Then Exit Do
                End If
                _scannerIndex += 1
            Loop While _scannerIndex < _formula.Count
            Return fnPieceList
        End Function
    End Class

End Class
