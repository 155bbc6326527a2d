Imports System.Runtime.InteropServices
Imports EvtaTra.Utilities
Imports System.IO
Imports System.Net.Mail
Imports Newtonsoft.Json

Partial Public Class iString

    Private Const CTag As String = "Tag"
    Private Const CColorSwatch As String = "ColorSwatch"

    Private Buf As String
    Private BufLen As Integer
    Private Ptr As Integer

    Public Function DMRound(vNumber As Double, vNumDigitsAfterDecimal As Integer) As Double
        ' This is a replacement for the VBA round function which rounds the
        ' number of digits after decimal point used by VBA Round() counted from left to right
        ' in some cases to even digits.
        ' This function will actuall round the number of diits after decimal
        ' regardless of number of digits.
        Return Math.Round(vNumber, vNumDigitsAfterDecimal, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' For a string, a Boolean literal is tried first. Then any number counts, with nonzero meaning
    ''' True, e.g. "0.5" is True and "0" is False. The number is parsed with the current culture.
    ''' </summary>
    ''' <summary>
    ''' Splits a sheet-level address ('Sheet 1'!A1 or a shape's Sheet1!Name) into the part after
    ''' the sheet (returned) and the sheet's name (rWksName, without its quotes when vUnquote).
    ''' </summary>
    Public Shared Function StripWksName(vAddress As String, ByRef rWksName As String, vUnquote As Boolean) As String
        Dim bang = InStrRev(vAddress, "!")
        If bang = 0 Then
            rWksName = ""
            Return vAddress
        End If
        rWksName = Left(vAddress, bang - 1)
        If vUnquote AndAlso rWksName.Length > 1 AndAlso rWksName.StartsWith("'") AndAlso rWksName.EndsWith("'") Then
            rWksName = rWksName.Substring(1, rWksName.Length - 2).Replace("''", "'")
        End If
        Return Mid(vAddress, bang + 1)
    End Function

    ''' <summary>
    ''' Takes the workbook's name out of an external address ([Book1.xlsx]Sheet1!$A$1 gives
    ''' Sheet1!$A$1, with rBookOrWksName Book1.xlsx); an address without one is returned as it is.
    ''' With vUnquote, quotes that only the workbook's name needed go too.
    ''' </summary>
    Public Function StripWkbName(vAddress As String, ByRef rBookOrWksName As String, vUnquote As Boolean) As String
        Dim open = InStr(vAddress, "[")
        Dim close = InStr(vAddress, "]")
        If open = 0 OrElse close < open Then
            rBookOrWksName = ""
            Return vAddress
        End If
        rBookOrWksName = Mid(vAddress, open + 1, close - open - 1)
        Dim stripped = Left(vAddress, open - 1) & Mid(vAddress, close + 1)
        If vUnquote AndAlso stripped.StartsWith("'") Then
            Dim sheet As String = ""
            Dim cell = StripWksName(stripped, sheet, True)
            If sheet.All(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c) Then stripped = sheet & "!" & cell
        End If
        Return stripped
    End Function

    ''' <summary>
    ''' An OLE colour (&amp;HBBGGRR) as the opaque 32-bit hex colour AARRGGBB that the ribbon's
    ''' colour swatches read.
    ''' </summary>
    Public Shared Function RGBTo32BitHex(vOleColor As Integer) As String
        Dim color = Drawing.ColorTranslator.FromOle(vOleColor)
        Return "FF" & color.R.ToString("X2") & color.G.ToString("X2") & color.B.ToString("X2")
    End Function

    ''' <summary>
    ''' Like InStr from vStart, but finds vFind only outside text enclosed in vQuoteChr (string
    ''' literals of a formula); 0 when it is not there.
    ''' </summary>
    Public Shared Function InStrNotWithinChr(vStart As Integer, vString As String, vFind As String, vQuoteChr As String) As Integer
        Dim quoted As Boolean = False
        For i = 1 To Len(vString)
            If Mid(vString, i, Len(vQuoteChr)) = vQuoteChr Then
                quoted = Not quoted
            ElseIf Not quoted AndAlso i >= vStart AndAlso Mid(vString, i, Len(vFind)) = vFind Then
                Return i
            End If
        Next
        Return 0
    End Function

    Public Function ConvertToBool(value As Object) As Boolean
        Dim result As Boolean = False
        If TypeOf value Is String Then
            If Boolean.TryParse(value, result) Then
                Return result
            Else
                Dim number As Single
                If Single.TryParse(value, number) Then
                    Return number <> 0
                End If
            End If
        ElseIf value IsNot Nothing Then
            ' Other non-null values are converted through their text, e.g. Integer 2 becomes "2",
            ' which gives True. Nothing and unparseable text give False.
            Return ConvertToBool(value.ToString())
        End If
        Return False
    End Function

    Public Function ChangePassword(vCurrentPassword As String, vOwnerHandle As IntPtr, ByRef rSuccessfullyChangedPassword As Boolean, Optional vMsgBoxCaption As String = "BelreVo") As String
        Try
            Dim fChangePassword As New fChangePassword(vCurrentPassword, vMsgBoxCaption, vOwnerHandle)

            fChangePassword.Show(EvtaTra.Models.FormShowConstants.VbModal)

            Dim NewPassword As String

            NewPassword = fChangePassword.Password

            rSuccessfullyChangedPassword = Not bCancel
            ' bCancel is set back after it is read, so the next call does not see this dialog's
            ' outcome.
            bCancel = True

            ' On cancel or error the current password comes back unchanged, so callers can assign
            ' the result without checking the flag.
            If rSuccessfullyChangedPassword Then
                ChangePassword = NewPassword
            Else
                ChangePassword = vCurrentPassword
            End If
        Catch ex As Exception
            Logger.LogError(ex, "t:\source\ralromex\Common\DMVBLibB_NET\iString.vb", 2321, "ChangePassword")
            rSuccessfullyChangedPassword = False
            ChangePassword = vCurrentPassword

        End Try
    End Function

    ''' <summary>
    ''' Returns vNumElements dot-separated parts, starting at the zero-based part vStartPeriod and
    ''' rejoined with dots. AfterPeriod("a.b.c.d", 1, 2) = "b.c".
    ''' </summary>
    Public Function AfterPeriod(vString As String, vStartPeriod As Integer, Optional ByVal vNumElements As Integer = 1) As String

        On Error GoTo ProcError

        Dim arStringElements
        Dim StringElementIdx As Integer
        Dim EndPeriod As Integer
        Dim NewString As String

        ' A negative start or a count below 1 returns Nothing.
        If ((vStartPeriod < 0) OrElse (vNumElements < 1)) Then GoTo ProcError
        StringElementIdx = vStartPeriod + 1
        arStringElements = DMSplit(vString, ".", -1, 1)

        If StringElementIdx > UBound(arStringElements) + 1 Then GoTo ProcError

        EndPeriod = StringElementIdx + vNumElements - 1
        ' The count is capped at the last part: AfterPeriod("a.b.c", 2, 5) = "c".
        If EndPeriod > UBound(arStringElements) + 1 Then EndPeriod = UBound(arStringElements) + 1

        For i As Integer = StringElementIdx - 1 To EndPeriod - 1
            NewString = NewString & arStringElements(i)
            If i < EndPeriod - 1 Then
                NewString = NewString & "."
            End If
        Next

        AfterPeriod = NewString

ProcError:
        Exit Function

    End Function


    ''' <summary>
    ''' Splits on CR LF, trims each line and keeps the non-blank lines in order. "a" &amp; vbNewLine
    ''' &amp; vbNewLine &amp; " b " gives {"a", "b"}.
    ''' </summary>
    Public Sub ParseTextbox(vTextboxString As String, ByRef rEntries() As String)
        On Error GoTo ProcError

        Dim arTextboxLines
        Dim TextboxLine As String
        Dim EntriesIdx As Integer = -1
        Dim LineIdx As Integer

        arTextboxLines = DMSplit(vTextboxString, "" & vbNewLine & "", -1, 1)
        For LineIdx = LBound(arTextboxLines) To UBound(arTextboxLines)
            TextboxLine = Trim(arTextboxLines(LineIdx))
            If TextboxLine <> "" Then
                EntriesIdx = EntriesIdx + 1
                ReDim Preserve rEntries(EntriesIdx)
                rEntries(EntriesIdx) = TextboxLine
            End If
        Next

        ' With no entries the array still gets one element, holding Nothing, so index 0 can always
        ' be read.
        If EntriesIdx = -1 Then ReDim rEntries(0)

ProcError:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Each character above 127 becomes the literal text "Chr(n)" with its decimal code, e.g. "é"
    ''' becomes "Chr(233)". The result contains only ASCII.
    ''' </summary>
    Public Shared Function MakeXMLFriendly(vString As String) As String
        Dim sNewString As String = ""

        For i As Integer = 0 To vString.Length - 1
            Try
                If AscW(vString(i)) > 127 Then
                    sNewString = sNewString & "Chr(" & AscW(vString(i)) & ")"
                Else
                    sNewString = sNewString & vString(i)
                End If
            Catch ex As Exception
                Logger.LogError("Failed to parse character: " & vString(i), ex, "t:\source\ralromex\Common\DMVBLibB_NET\iString.vb", 2550, "MakeXMLFriendly")
            End Try
        Next

        MakeXMLFriendly = sNewString
    End Function

    ''' <summary>
    ''' Format a path so that it ends with a sinlge slash. Basic slash direction handling and no regex makes it fast. Works on drive paths, UNC paths, and URLs.
    ''' </summary>
    Public Shared Function FormatPath(path As String, Optional forDisplay As Boolean = False) As String
        ' For an empty path the slash type is "", but the check below returns before it is used.
        Dim slashType As String = GetSlashTypeForPath(path)
        If String.IsNullOrEmpty(path) Then Return ""
        Try
            ' Without forDisplay, one trailing slash of the path's own type is ensured: "C:\a"
            ' becomes "C:\a\". With forDisplay, a path ending in that slash is passed to Chop.
            If Strings.Right(path, 1) <> slashType Then
                If Not forDisplay Then
                    path &= slashType
                End If
            ElseIf forDisplay Then
                path = Chop(path, 1)
            End If
            Return path
        Catch ex As Exception
            Logger.LogError(ex, "t:\source\ralromex\Common\DMVBLibB_NET\iString.vb", 2632, "FormatPath")
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Returns an appropriate slash direction.  For a url and unc drives we return "/". Otherwise, returns "\".
    ''' </summary>
    Public Shared Function GetSlashTypeForPath(path As String) As String
        If String.IsNullOrEmpty(path) Then Return ""

        ' URLs and paths starting with "//" use "/". A backslash UNC path such as "\\srv\share"
        ' gets "\".
        If DMUtilities.Win.PathIsURL(path) Or path.StartsWith("//") Then
            Return "/"
        Else
            Return "\"
        End If
    End Function


    ''' <summary>
    ''' Combined path parts into a single path, handling drive paths, UNC paths, and URLs.
    ''' </summary>
    Public Shared Function CombinePath(ParamArray parts As String()) As String
        ' Returns empty only when the array is Nothing or every part is empty. Empty middle parts
        ' still add a separator: ("a", "", "b") gives "a\\b".
        If parts Is Nothing OrElse parts.All(Function(part As String) String.IsNullOrEmpty(part)) Then Return String.Empty

        ' The first part alone decides the separator for the whole result.
        Dim slashType As String = GetSlashTypeForPath(parts(0))
        Dim slashes As Char() = {"/"c, "\"c}

        For pi As Integer = 0 To parts.Length - 1
            'If this is the first part of a UNC network drive path trim any trailing slash only.
            'If this is just a normal path chop off both leading and trailing slashes.
            parts(pi) = If(pi = 0 AndAlso DMUtilities.Win.PathIsUNC(parts(pi)), parts(pi).TrimEnd(slashes), parts(pi).Trim(slashes))
        Next

        Return String.Join(slashType, parts)
    End Function

    '************************************************************************************************
    '*	Public Class Level Data; Constants; Variables; Methods, Functions, and Properties           *
    '************************************************************************************************

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Public Function IsHttpPath(vPath As String) As Boolean
        Try
            Dim lcaseVPath = LCase(vPath)
            ' The prefix match ignores case. Nothing returns False.
            If lcaseVPath?.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                Return True
            ElseIf lcaseVPath?.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    Public Shared Function AreUrlsEqual(urlStringA As String, urlStringB As String) As Boolean
        Dim uriA As Uri = Nothing
        ' Both strings must parse as absolute URIs, otherwise the result is False even for
        ' identical text.
        If Not Uri.TryCreate(urlStringA, UriKind.Absolute, uriA) Then Return False

        Dim uriB As Uri = Nothing
        If Not Uri.TryCreate(urlStringB, UriKind.Absolute, uriB) Then Return False

        Return uriA.Equals(uriB)
    End Function

    Public Shared Function ExtractBasenameFromFilename(filename As String) As String
        Dim strippedName As String = StripFileExt2(filename, ".")
        Dim basename As String
        Dim extension As String = "" 'not needed, since a file name (and not a path) is given

        SplitFileName2(strippedName, basename, extension)

        ExtractBasenameFromFilename = basename
    End Function

    Public Function StripNulls(vOrig As String) As String

        ' Everything from the first null character on is dropped: "ab" & vbNullChar & "cd" gives
        ' "ab". Nothing comes back unchanged.
        If InStr(vOrig, vbNullChar) > 0 Then
            vOrig = Left(vOrig, InStr(vOrig, vbNullChar) - 1)
        End If

        StripNulls = vOrig
    End Function

    ''' <summary>
    ''' Lower case is accepted, any other character returns -1, and an empty string returns 0.
    ''' </summary>
    Public Function RomanToArabic(vNumeral As String) As Integer

        ' Roman numeral values for characters
        ' I = 1
        ' V = 5
        ' X = 10
        ' L = 50
        ' C = 100
        ' D = 500
        ' M = 1000

        '   Numerals can be combined only in proper number sequence.
        '   Mch, each successive numeral must be less than or equal to the
        '   previous numeral. Mch, Characters must be in descending order
        '   when read from left to right. Mch, It is invalid for any of the
        '   following numerals to appear as many as four times in sucession:
        '        I V X L C D M
        '   Additionally, it is also invalid for any of the following i-
        '   numerals to appear more than once in sucession:
        '        V D M

        ' NOTE: Method somewhat copied from VLookUp Function program.

        Dim nNumeral As Integer
        Dim nCharValue As Integer
        Dim nLastCharValue As Integer
        Dim nChar As String
        Dim nThisConvert As Integer


        ' ****  Initialization for Roman to Arabic Conversion Process  ***
        ' nNumeral defined as variable of type integer for use in processing.
        ' Upper-case numerals to eliminate conversion problems.
        vNumeral = UCase(vNumeral)

        ' Initialize arabic number equivalent (return value) to zero.
        '   If an invalid character is entered, -1 is returned.

        ' Initialize value of character to left of 'nChar' (which, at this time,
        '   is the character to the right of 'nChar') to an arbitrary number in order
        '   to begin the Roman to Arabic Conversion process.
        nLastCharValue = 1000

        ' ************** Begin Main Roman to Arabic Conversion **************
        For nThisConvert = 1 To Len(vNumeral)

            ' Process char at nThisConvert into arabic equivalent (nCharValue).
            nChar = Mid(vNumeral, nThisConvert, 1)
            Select Case nChar
                ' *******************  Begin Character Check  ******************
                Case "I"
                    nCharValue = 1
                Case "V"
                    nCharValue = 5
                Case "X"
                    nCharValue = 10
                Case "L"
                    nCharValue = 50
                Case "C"
                    nCharValue = 100
                Case "D"
                    nCharValue = 500
                Case "M"
                    nCharValue = 1000
                ' ***********  Below cannot go in previous select  ************
                Case Else
                    RomanToArabic = -1
                    Exit Function
                    ' *******************  End Character Check  *******************
            End Select

            ' ****  Conversion from Roman to Arabic Number Process  ****
            ' Basically, rule is that if a larger value is found first
            '   then the value of the larger value is added to the overall
            '   non-roman number.  If the larger value was found second,
            '   then the small value is subtracted from the larger value,
            '   otherwise the smaller value is added.

            ' If this char has bigger value than the last char,  then
            ' last char should be subtracted.
            If (nCharValue > nLastCharValue) Then
                nNumeral = nNumeral + nCharValue - (2 * nLastCharValue)
                ' Otherwise last char should just be added to nNumeral.
            Else
                nNumeral = nNumeral + nCharValue
            End If

            ' As it turned out nCharValue was greater than nLastCharValue, so
            '   nCharValue must take nLastCharValue so that, if the next char
            '   we test is bigger, it will subtract (2 * nCharValue) from
            '   nNumeral.
            nLastCharValue = nCharValue
        Next nThisConvert

        RomanToArabic = nNumeral

    End Function


    ''' <summary>
    ''' Splits "C:\a\b.xlsx" into the folder "C:\a" and the name "b.xlsx" (URLs at "/").
    ''' </summary>
    Public Shared Sub SplitFileFullName(vFullName As String, ByRef rPath As String, ByRef rFileName As String)
        Dim i As Integer = If(vFullName, "").LastIndexOfAny({"\"c, "/"c})
        rPath = If(i < 0, "", vFullName.Substring(0, i))
        rFileName = If(i < 0, If(vFullName, ""), vFullName.Substring(i + 1))
    End Sub

    ''' <summary>
    ''' As SplitFileFullName, for a URL: "https://host/a/b.pptx" gives "host/a" and "b.pptx" (the
    ''' scheme stays with the caller).
    ''' </summary>
    Public Shared Sub SplitFullURL(vFullURL As String, ByRef rPath As String, ByRef rFileName As String)
        Dim sp As Integer = InStr(1, vFullURL, "//")
        SplitFileFullName(If(sp > 0, Mid(vFullURL, sp + 2), vFullURL), rPath, rFileName)
    End Sub

    ''' <summary>
    ''' Joins a folder and a file name with the folder's own kind of slash.
    ''' </summary>
    Public Shared Function MakeFullName(vFileName As String, vPath As String) As String
        If String.IsNullOrEmpty(vPath) Then Return vFileName
        Dim slash As String = GetSlashTypeForPath(vPath)
        Return vPath.TrimEnd("\"c, "/"c) & slash & vFileName
    End Function

    Public Shared Function DMSplit(vString As String, vDelimiter As String, Optional vLimit As Integer = -1, Optional vCompare As Integer = 0) As String()
        Return Split(If(vString, ""), vDelimiter, vLimit, CType(vCompare, CompareMethod))
    End Function

    ''' <summary>
    ''' Removes vCount characters from the end.
    ''' </summary>
    Public Shared Function Chop(vString As String, vCount As Integer) As String
        If Len(vString) <= vCount Then Return ""
        Return Left(vString, Len(vString) - vCount)
    End Function

    ''' <summary>
    ''' The extension with its period, "" when there is none: "a.b.xlsx" gives ".xlsx".
    ''' </summary>
    Public Shared Function FileExt(vFileName As String) As String
        Dim i As Integer = InStrRev(vFileName, ".")
        Return If(i > 0, Mid(vFileName, i), "")
    End Function

    ''' <summary>
    ''' The name without what follows its last vDelimiter: "a.b.xlsx" gives "a.b".
    ''' </summary>
    Public Shared Function StripFileExt2(vFileName As String, Optional vDelimiter As String = ".") As String
        Dim i As Integer = InStrRev(vFileName, vDelimiter)
        Return If(i > 0, Left(vFileName, i - 1), vFileName)
    End Function

    ''' <summary>
    ''' Splits a name into its base and the number or extension it ends in: "Book12" gives "Book"
    ''' and "12"; "report.v2" gives "report" and "v2".
    ''' </summary>
    Public Shared Sub SplitFileName2(vFileName As String, ByRef rBasename As String, ByRef rSuffix As String)
        Dim i As Integer = InStrRev(vFileName, ".")
        If i > 0 Then
            rBasename = Left(vFileName, i - 1)
            rSuffix = Mid(vFileName, i + 1)
            Return
        End If
        i = Len(vFileName)
        Do While i > 0 AndAlso Char.IsDigit(vFileName(i - 1))
            i -= 1
        Loop
        rBasename = Left(vFileName, i)
        rSuffix = Mid(vFileName, i + 1)
    End Sub

    ''' <summary>
    ''' Cuts a string at its first null character, as Windows calls fill their buffers.
    ''' </summary>
    Public Function Trim0(vString As String) As String
        Dim i As Integer = InStr(vString, vbNullChar)
        Return If(i > 0, Left(vString, i - 1), vString)
    End Function

    Public Function DMAsc(vChar As String) As Integer
        Return AscW(vChar)
    End Function

    Public Function DMChr(vCode As Integer) As String
        Return ChrW(vCode)
    End Function

    ''' <summary>
    ''' Turns each "Chr(n)" that MakeXMLFriendly wrote for a character past 127 back into it.
    ''' </summary>
    Public Shared Function TranslateIntoSymbol(vString As String) As String
        If vString Is Nothing Then Return ""
        Return Text.RegularExpressions.Regex.Replace(vString, "Chr\((\d+)\)", Function(m) ChrW(CInt(m.Groups(1).Value)))
    End Function

    ''' <summary>
    ''' Replaces each control character that XML can't carry (tabs, line feeds and returns stay).
    ''' </summary>
    Public Shared Function ReplaceControlCharacters(vString As String, vReplacement As String) As String
        Dim result As New Text.StringBuilder
        For Each c As Char In If(vString, "")
            result.Append(If(Char.IsControl(c) AndAlso c <> vbTab AndAlso c <> vbLf AndAlso c <> vbCr, vReplacement, c))
        Next
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Splits a path into its folder (rPath, with its trailing slash) and file name (rFileName);
    ''' with vReturnName the file name is also the result, else the folder.
    ''' </summary>
    Public Shared Function StripPath(vFullName As String, Optional ByRef rFileName As String = "", Optional vReturnName As Boolean = False) As String
        Dim i As Integer = If(vFullName, "").LastIndexOfAny({"\"c, "/"c})
        rFileName = If(i < 0, If(vFullName, ""), vFullName.Substring(i + 1))
        Dim folder As String = If(i < 0, "", vFullName.Substring(0, i + 1))
        Return If(vReturnName, rFileName, folder)
    End Function

    ''' <summary>
    ''' Loads string vID of the program's numbered string table. That table is not part of this
    ''' checkout, so every lookup fails and gives an empty string.
    ''' </summary>
    Public Function DMLoadString(vID As Integer, Optional vNumStrings As Integer = 1) As String
        Return ""
    End Function

    ''' <summary>
    ''' The text up to the parenthesis that closes one opened before it: "A1/B1),0,A1/B1)" gives
    ''' "A1/B1". Parentheses inside quotes don't count; with none unmatched the whole text returns.
    ''' </summary>
    Public Function ShaveParenContentsRight(vText As String) As String
        Dim depth As Integer = 0
        Dim inQuotes As Boolean = False
        For i As Integer = 0 To If(vText, "").Length - 1
            Select Case vText(i)
                Case """"c : inQuotes = Not inQuotes
                Case "("c : If Not inQuotes Then depth += 1
                Case ")"c
                    If Not inQuotes Then
                        If depth = 0 Then Return vText.Substring(0, i)
                        depth -= 1
                    End If
            End Select
        Next
        Return If(vText, "")
    End Function

    Private Sub Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Splits a full name into its folder and file name; with vGetBaseName, rBaseName gets the
    ''' name that the versions of the file share (ExtractBasenameFromFilename).
    ''' </summary>
    Public Sub ParseFileFullName(vFullName As String, Optional ByRef rPath As String = "", Optional ByRef rFileName As String = "",
                                 Optional vGetBaseName As Boolean = False, Optional ByRef rBaseName As String = "")
        SplitFileFullName(vFullName, rPath, rFileName)
        If vGetBaseName Then rBaseName = ExtractBasenameFromFilename(rFileName)
    End Sub

    ''' <summary>
    ''' The folder one level up: "C:\Program Files\Office\root" gives "C:\Program Files\Office".
    ''' </summary>
    Public Shared Function RaisePathLevel(ByVal vPath As String) As String
        Dim folder As String = Nothing, name As String = Nothing
        SplitFileFullName(If(vPath, "").TrimEnd("\"c, "/"c), folder, name)
        Return folder
    End Function

    ''' <summary>
    ''' Whether two texts are the same once their spaces are evened out and case is ignored
    ''' ("Net  income" and "net income").
    ''' </summary>
    Public Function StringsAreMappable(ByVal vText1 As String, ByVal vText2 As String) As Boolean
        Dim even = Function(vText As String) System.Text.RegularExpressions.Regex.Replace(If(vText, "").Trim(), "\s+", " ")
        Return String.Equals(even(vText1), even(vText2), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The number of digits after the decimal point of a number written out ("12.340" gives 3).
    ''' </summary>
    Public Function NumDecimals(ByVal vValue As Object) As Integer
        Dim text As String = Convert.ToString(vValue, Globalization.CultureInfo.InvariantCulture)
        Dim point As Integer = text.IndexOf("."c)
        If point < 0 Then Return 0
        Dim digits As Integer = 0
        Do While point + 1 + digits < text.Length AndAlso Char.IsDigit(text(point + 1 + digits))
            digits += 1
        Loop
        Return digits
    End Function

    ''' <summary>vText with every vFind replaced by vReplace (case as given).</summary>
    Public Function QuickReplace(vText As String, vFind As String, vReplace As String) As String
        If String.IsNullOrEmpty(vText) OrElse String.IsNullOrEmpty(vFind) Then Return vText
        Return vText.Replace(vFind, vReplace)
    End Function

    ''' <summary>True for a year alone: four digits from 1900 to 2099 (spaces around aside).</summary>
    Public Function IsYear(vValue As String) As Boolean
        Dim lText = Trim(vValue)
        Return lText.Length = 4 AndAlso lText.All(AddressOf Char.IsDigit) AndAlso CInt(lText) >= 1900 AndAlso CInt(lText) <= 2099
    End Function
End Class
