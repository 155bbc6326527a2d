' Finds the run of characters at the end of a text that forms a footnote marker and returns it as
' 0-based indexes. It first locates the last digit and notes any colon, semicolon or closing
' bracket after it. It then walks left from that digit, taking in digits, spaces and a matching
' opening bracket. Outside brackets it also takes letters, as long as a digit is still among the
' three preceding non-space characters. Every helper reads and moves the same
' FootnoteSuperscriptCellInfo, whose position ends as the start of the run.
Imports System.Text.RegularExpressions

Public Class FootnoteSuperscriptOperations
    ''' <summary>
    ''' Used only by the shortcut in GetIndexValue. A character from this set just before the last
    ''' digit keeps the backward scan running.
    ''' </summary>
    Private Shared ReadOnly CharacterToSkip As New HashSet(Of String) From {" ", "[", "("}

    ''' <summary>
    ''' Examples: "Revenue1" gives {7}, "Sales (1)" gives {5,6,7,8}, "x1y2" gives {1,2,3}, and
    ''' Nothing or text with no digit gives an empty sequence.
    ''' </summary>
    Public Shared Function FindIndexesToSuperscript(strData As String) As IEnumerable(Of Integer)
        Dim cellInfo As New FootnoteSuperscriptCellInfo

        ' Nothing is treated as empty text. Position starts at the length, so the first check
        ' covers the whole text.
        cellInfo.strData = If(strData, String.Empty)
        cellInfo.length = cellInfo.strData.Length
        cellInfo.position = cellInfo.length

        Dim hasDigit = FindFirstDigitStartingFromTheEnd(cellInfo)
        If hasDigit = False Then
            Return Enumerable.Empty(Of Integer)()
        ElseIf cellInfo.position = 0 AndAlso Not IsNumeric(Left(cellInfo.strData, 1)) Then
            Return Enumerable.Empty(Of Integer)()
        End If

        GetIndexValue(cellInfo)

        ' A closing bracket was seen, but its opening bracket was never reached. For "a3)" nothing
        ' is superscripted.
        If (cellInfo.roundedBracket = True OrElse cellInfo.squareBracket = True) AndAlso cellInfo.insideBrackets = True Then
            Return Enumerable.Empty(Of Integer)()
        End If

        ' Drops the final character from the run. For "Item 3:" the run shrinks from 4..6 to 4..5,
        ' which leaves the colon plain.
        If cellInfo.colon = True Then cellInfo.length -= 1

        ' Position is the 0-based start and length is the exclusive end, so the count is their
        ' difference.
        Return Enumerable.Range(cellInfo.position, cellInfo.length - cellInfo.position)
    End Function

    ''' <summary>
    ''' Returns False without scanning when the last three non-space characters hold no digit. In
    ''' that case the text has a digit, so the loop meets one before i reaches 0.
    ''' </summary>
    Private Shared Function FindFirstDigitStartingFromTheEnd(c As FootnoteSuperscriptCellInfo) As Boolean
        If CheckAtLeast1DigitInThe3PreviousCharacters(c) = False Then Return False

        For i = c.position To 0 Step -1
            Dim current As String = Mid(c.strData, i, 1)
            ' Mid is 1-based, so i - 1 stores the digit's 0-based index.
            If IsNumeric(current) Then
                ' This function gets the index of a digit, but starting from the string position it was set
                c.position = (i - 1)
                Return True
            ElseIf current = ":" OrElse current = ";" Then
                ' These flags are set only by characters to the right of the last digit, because
                ' the loop returns at the first digit it meets.
                c.colon = True
            ElseIf current = ")" Then
                c.insideBrackets = True
                c.roundedBracket = True
            ElseIf current = "]" Then
                c.insideBrackets = True
                c.squareBracket = True
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Called while walking left after a closing bracket was recorded. A further closing bracket of
    ''' the same kind, or any character while still inside brackets, is taken into the run. Outside
    ''' brackets it returns False, which stops the scan.
    ''' </summary>
    Private Shared Function CheckForFurtherBrackets(c As FootnoteSuperscriptCellInfo, character As Char) As Boolean
        If (c.roundedBracket = True AndAlso character = ")") OrElse
           (c.squareBracket = True AndAlso character = "]") Then
            c.position -= 1
            c.insideBrackets = True
            Return True
        ElseIf c.insideBrackets = True Then
            c.position -= 1
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' GetChar is 1-based, so GetChar(strData, position) reads the character just left of the
    ''' current 0-based start of the run.
    ''' </summary>
    Private Shared Sub GetIndexValue(c As FootnoteSuperscriptCellInfo)
        ' A last digit at index 0 keeps the run starting at the first character, so "5" gives {0}.
        If c.position = 0 Then Exit Sub
        ' Example of the shortcut: in "Note2ab" the last digit is at index 4, which is length - 3,
        ' and is preceded by "e". Position becomes 7 and the run is empty.
        Dim current As Char = GetChar(c.strData, c.position)

        ' This is not a mistake.
        ' If that condition is satisfied then the loop will be skipped
        ' and the position is moved to the end of the string
        If Not CharacterToSkip.Contains(current) AndAlso
           (c.position = c.length - 3) Then
            c.position = c.length
            Exit Sub
        End If

        ' The loop runs position times, and every pass that continues lowers position by exactly
        ' one, so GetChar never receives an index below 1.
        For i = c.position To 1 Step -1
            current = GetChar(c.strData, c.position)
            Select Case True
                Case IsNumeric(current)
                    ' Once the opening bracket has been passed, a digit outside it ends the run.
                    ' In "a1 (2)" only " (2)" is taken.
                    If (c.roundedBracket = True OrElse c.squareBracket = True) AndAlso c.insideBrackets <> True Then
                        Exit For
                    Else
                        c.position -= 1
                    End If
                Case current = " "
                    c.position -= 1

                ' Reaching the opening bracket that matches the recorded closing one clears
                ' insideBrackets. Without that, FindIndexesToSuperscript rejects the run.
                Case current = "(" AndAlso c.roundedBracket = True _
                        OrElse current = "[" AndAlso c.squareBracket = True

                    c.position -= 1
                    c.insideBrackets = False

                ' An opening bracket with no recorded closing bracket puts position back at the
                ' length and stops. Without the colon flag, the result is then empty.
                Case current = "(" OrElse current = "["
                    c.position = c.length
                    Exit Sub

                Case Else

                    ' With no brackets, other characters are taken only while a digit is among the
                    ' last three non-space characters up to the current one. "x1y2" keeps "1y2"
                    ' and stops at "x". A stray closing bracket also stops the run.
                    If (c.roundedBracket = False AndAlso c.squareBracket = False) AndAlso
                       (CheckAtLeast1DigitInThe3PreviousCharacters(c) = False OrElse
                        current = ")" OrElse
                        current = "]") Then
                        Exit For
                    Else
                        If c.roundedBracket = True OrElse c.squareBracket = True Then
                            If CheckForFurtherBrackets(c, current) = False Then Exit Sub
                        Else
                            c.position -= 1
                        End If
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Takes the first position characters (the whole text when position equals the length), strips
    ''' spaces and tests the last three or fewer for a decimal digit. A position of 0 gives empty
    ''' text and False.
    ''' </summary>
    Private Shared Function CheckAtLeast1DigitInThe3PreviousCharacters(c As FootnoteSuperscriptCellInfo) As Boolean
        Dim stringToCheck As String = Right((Mid$(c.strData, 1, c.position)).Replace(" ", String.Empty), 3)
        Dim regex As New Regex("\d")
        Return regex.IsMatch(stringToCheck)
    End Function
End Class
