Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Windows
Imports System.Windows.Controls
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Utilities
Imports DMUtilities
Imports DMUtilities.StorageManager
Imports DMVBLibB
Imports GaldaTro
Imports BelreVo.Utilities.Office.Excel
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The Export Sheet module allows user to save the current Excel sheet as a text file.
''' </summary>
Public Class fExportSheet: Inherits CompatibleWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Carries the dialog choices into the shared export methods. HasExponent is set during
    ''' formatting and read back by the OK handler.
    ''' </summary>
    Private Class ExportState
        Public FieldDelimiter As String
        Public TextFileName As String
        Public HasExponent As Boolean
        Public IsQuotedStringsChecked As Boolean
    End Class

    Private Const DoubleQuote As String = """"
    ''' <summary>
    ''' Two quote characters, used to escape one embedded quote inside a quoted field.
    ''' </summary>
    Private Const EscapedDoubleQuote As String = """"""
    Private _delimiterErrorText as String
    Public Property DelimiterErrorText as String
        Get
            Return _delimiterErrorText
        End Get
        Set(value As String)
            _delimiterErrorText = value
            OnPropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Collapsed until validation reports a problem.
    ''' </summary>
    Private _errorVisibility As Visibility = Visibility.Collapsed
    Public Property ErrorVisibility As Visibility
        Get
            Return _errorVisibility
        End Get
        Set
            _errorVisibility = Value
            OnPropertyChanged
        End Set
    End Property

    Public Sub New()
        MyBase.New(mDOM.HostApp.Hwnd)
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' True by default, because the XAML default of custom "," is a valid delimiter.
    ''' </summary>
    Private _isOkayEnabled  As Boolean = True
    Public Property IsOkayEnabled As Boolean
        Get
            Return _isOkayEnabled
        End Get
        Set
            _isOkayEnabled = value
            OnPropertyChanged
        End Set
    End Property

    ''' <summary>
    ''' Iterate over entire sheet, and write the values of the visible cells to
    ''' the designated text file.
    ''' </summary>
    ''' <param name="state">State Values based on which text file will be written.</param>
    ''' <returns>True if sheet is successfully exported; false otherwise.</returns>
    Private Shared Function ExportVisibleValuesToFile(state As ExportState) As Boolean
        Try
            ' Append is False, so an existing file is overwritten. The file is opened before the
            ' used range is checked, so an empty sheet still leaves an empty file at this path.
            Using fileStream As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(state.TextFileName, False)
                Dim usedRange As Excel.Range = iWorksheet.UsedRangeWithContent()
                ' Returning False keeps the dialog open.
                If usedRange Is Nothing
                    iScreen.DMMsgBox("", "Current sheet is empty. Nothing was exported.", MsgBoxStyle.OkOnly, "Export Sheet Failed")
                    Return False
                End If
                Dim visibleAreas() As String = GetVisibleAreas(usedRange)
                ' SortedSet drops duplicates and iterates in ascending order. Rows or columns
                ' shared by several areas are written once, in sheet order.
                Dim visibleRows As New SortedSet(Of Integer)
                Dim visibleCols As New SortedSet(Of Integer)

                'The visible areas are identified using their row and column ranges.
                'Parse each range to determine what rows/columns it encompasses.
                'Store each unique row and column in the SortedSet variables. This
                'will ensure only unique rows/cols will be written when we loop over the 
                'value matrix.
                For Each area As String In visibleAreas
                    Dim rowStart As Integer
                    Dim colStart As Integer
                    Dim rowEnd As Integer
                    Dim colEnd As Integer
                    ExtractRowColNums(area, rowStart, colStart, rowEnd, colEnd)
                    StoreVisibleRowsCols(visibleRows, rowStart, rowEnd)
                    StoreVisibleRowsCols(visibleCols, colStart, colEnd)
                Next
                ' Value is read from Excel once, and then indexed by the row and column numbers
                ' collected above.
                Dim valueMatrix As Object = usedRange.Value
                If Not TypeOf valueMatrix Is Array Then
                    Dim singleValue(1, 1) As Object
                    singleValue(1, 1) = valueMatrix
                    valueMatrix = singleValue
                End If
                WriteVisibleValuesToFile(fileStream, visibleRows, visibleCols, valueMatrix, state)
                ' Leaving the Using block disposes the writer, which flushes the written lines to
                ' disk.
                Return True
            End Using
        Catch e As PathTooLongException
            ' PathTooLongException derives from IOException, so this handler must stay above the
            ' IOException one or it is never reached.
            Logger.LogError("Failed to create file because path is too long.", e)
            iScreen.DMMsgBox("", "Failed to create the text file because path is too long. Please select a shorter directory and retry.", MsgBoxStyle.OkOnly, "Export Sheet Failed")
        Catch e As UnauthorizedAccessException
            Logger.LogError("Failed to create file.", e)
            iScreen.DMMsgBox("", "Failed to create the text file. Please make sure the selected file is not read-only or opened by another application.", MsgBoxStyle.OkOnly, "Export Sheet Failed")
        Catch e As IOException
            Logger.LogError("Failed to create file.", e)
            iScreen.DMMsgBox("", "Failed to create the text file. Please make sure that you have enough disk space and the selected file is not read-only or opened by another application.", MsgBoxStyle.OkOnly, "Export Sheet Failed")
        Catch e As Exception
            Logger.LogError(e)
            iScreen.DMMsgBox("", "An Exception occurred while writing to the text file. If this issue persists please contact Fabrikam.", MsgBoxStyle.OkOnly, "Export Sheet Failed")
        End Try
        ' Reached only after one of the handlers above has shown its message.
        Return False
    End Function

    ''' <summary>
    ''' Get the visible areas in the current sheet.
    ''' </summary>
    ''' <param name="usedRange">Range containing used values.</param>
    ''' <returns>Array containing the addresses of all the visible areas.</returns>
    Private Shared Function GetVisibleAreas(usedRange As Excel.Range) As String()
        Dim visibleAreasAddressStr As String = usedRange.SpecialCells(Excel.XlCellType.xlCellTypeVisible).Address(ReferenceStyle:=Excel.XlReferenceStyle.xlR1C1)
        ' Areas are comma-separated, so "R1C1:R3C2,R5C1:R7C2" gives two entries.
        Return visibleAreasAddressStr.Split(","c)
    End Function

    ''' <summary>
    ''' Iterate over the value matrix and write values from visible cells to the designated text file.
    ''' </summary>
    ''' <param name="fileStream">StreamWriter used to write to a file.</param>
    ''' <param name="visibleRows">Collection containing the visible rows in the sheet.</param>
    ''' <param name="visibleCols">Collection containing the visible columns in the sheet.</param>
    ''' <param name="valueMatrix">Matrix containing values from the used range.</param>
    ''' <param name="state">State Values based on which text file will be written.</param>
    Private Shared Sub WriteVisibleValuesToFile(fileStream As StreamWriter, visibleRows As SortedSet(of Integer), visibleCols As SortedSet(of Integer), 
                                                valueMatrix As Object, state As ExportState)
        ' Every visible row is paired with every visible column. A cell is written whenever its
        ' row and its column each appear in some visible area.
        For Each row As integer In visibleRows
            Dim line as New StringBuilder
            For Each col as Integer In visibleCols
                line.Append(FormatCellValue(valueMatrix(row, col), state))
                line.Append(state.FieldDelimiter)
            Next
            'There is always a delimiter at the end of the string
            If line.Length <> 0 Then
                ' Shortening Length by the delimiter length drops the delimiter appended after
                ' the last column.
                line.Length -= state.FieldDelimiter.Length
                fileStream.WriteLine(line.ToString())
            End If
        Next
    End Sub

    ''' <summary>
    ''' Determines which rows or columns are visible by iterating over the bounds of an area and saving off each 
    ''' rows or columns which is visible i.e. Every row or column between the start and end rows or columns.
    ''' </summary>
    ''' <param name="visibleRowsOrCols">Collection containing the visible rows or columns in the sheet.</param>
    ''' <param name="rowOrColStart">The beginning row or column of the visible area.</param>
    ''' <param name="rowOrColEnd">The last row or column of the visible area.</param>
    Private Shared Sub StoreVisibleRowsCols(visibleRowsOrCols As SortedSet(Of Integer), rowOrColStart As Integer,
                                            rowOrColEnd As Integer)
        ' Both bounds are inclusive, so 5 To 7 stores 5, 6 and 7.
        For i As Integer = rowOrColStart To rowOrColEnd
            visibleRowsOrCols.Add(i)
        Next
    End Sub

    ''' <summary>
    ''' Extract the row and column numbers in the area identified by the address.
    ''' </summary>
    ''' <param name="areaAddress">The address the area.</param>
    ''' <param name="rowStart">The beginning row number of the visible area.</param>
    ''' <param name="colStart">The beginning column number of the visible area.</param>
    ''' <param name="rowEnd">The last row number of the visible area.</param>
    ''' <param name="colEnd">The last column number of the visible area.</param>
    ''' <exception cref="ArgumentException">Occurs when the given address is not in the correct format.</exception>
    Private Shared Sub ExtractRowColNums(areaAddress As String, ByRef rowStart As Integer, ByRef colStart As Integer,
                                         ByRef rowEnd As Integer, ByRef colEnd As Integer)
        ' Splitting on R, C and ':' leaves only the numbers. For example, "R2C3:R10C4" gives {2,
        ' 3, 10, 4} and "R5C1" gives {5, 1}.
        Dim delimitersRegx() As Char = {"R"c, "C"c, ":"c}
        ' Whole-row addresses such as "R1:R3" and whole-column addresses such as "C2:C4" have no
        ' RnCn part. They throw here, and the general handler in ExportVisibleValuesToFile reports
        ' the failure.
        If Not IsValidAreaAddress(areaAddress) Then
            Throw New ArgumentException("The given area spanned entire rows or columns; failed to extract row/col numbers")
        End If
        'The delimitersRegx array stores 3 characters - "R", "C" and ":". The areaAddress is in the
        'format R(x)C(y):R(a)C(b). These characters when removed leave us with a string containing only
        'the digits. When the string is split by using these characters we get an array which contains a
        'series of numbers i.e. In the end we get x, y, a, b. In case the split only results in x and y,
        'it would mean that the address contains only a single cell. This is why the last row and column
        'numbers are set to the same as the start.
        Dim numbers() As String = areaAddress.Split(delimitersRegx, StringSplitOptions.RemoveEmptyEntries)
        rowStart = Convert.ToInt32(numbers(0))
        colStart = Convert.ToInt32(numbers(1))
        If numbers.Length > 2 Then
            rowEnd = Convert.ToInt32(numbers(2))
            colEnd = Convert.ToInt32(numbers(3))
        Else
            rowEnd = rowStart
            colEnd = colStart
        End If
    End Sub

    ''' <summary>
    ''' Verify that a given string is in the correct address format. 
    ''' </summary>
    ''' <param name="areaAddress">The address the area.</param>
    ''' <returns>True if string is in the correct format; else false.</returns>
    Private Shared Function IsValidAreaAddress(areaAddress As String) As Boolean
        Dim regex As Regex = New Regex("(R\d+C\d+)(:(R\d+C\d+))?")
        Return (regex.Match(areaAddress).Success)
    End Function

    ''' <summary>
    ''' This method checks the value of the cell and decides its type. Based on its type, the appropriate
    ''' formatter method is invoked.
    ''' </summary>
    ''' <param name="value">Cell object.</param>
    ''' <param name="state">State Values based on which text file will be written.</param>
    ''' <returns>The formatted cell as a string.</returns>
    Private Shared Function FormatCellValue(value As Object, state As ExportState) As String
        ' Only Double takes the number path. Every other type, including Nothing for blank cells,
        ' is formatted as a string.
        If TypeName(value) = "Double" Then
            Return FormatNumberTypeValue(value, state)
        End If
        Return FormatStringTypeValue(value, state)
    End Function

    ''' <summary>
    ''' Check for scientific notation in a cell of type "Number" and return back its string representation.
    ''' </summary>
    ''' <param name="value">Cell object.</param>
    ''' <param name="state">State Values based on which text file will be written.</param>
    ''' <returns>The number type cell as a string.</returns>
    Private Shared Function FormatNumberTypeValue(value As Object, state As ExportState) As String
        ' Double.ToString() switches to E notation for very large or small magnitudes. For
        ' example, 1E+20 or 1.5E-07. It also uses the current culture, so the decimal separator
        ' can be a comma.
        Dim extractedValue As String = value.ToString()
        'If any cell contains value in scientific notation, the flag is set to enable a warning
        'to user
        state.HasExponent = state.HasExponent OrElse IsCellScientificNotation(extractedValue)
        ' Numbers are quoted only when they contain the delimiter. With a comma delimiter, a
        ' culture-formatted "1,5" becomes "1,5" in quotes. The quoted-strings option does not
        ' apply to numbers.
        If extractedValue.Contains(state.FieldDelimiter) Then
            extractedValue = String.Format("{0}{1}{2}", DoubleQuote, extractedValue, DoubleQuote)
        End If
        Return extractedValue
    End Function

    ''' <summary>
    ''' Process a string in a cell and if the user has selected enclosing strings with double quotes 
    ''' or selected a custom delimiter that appears in the string, enclose the string in double quotes.
    ''' </summary>
    ''' <param name="value">Cell object.</param>
    ''' <param name="state">State Values based on which text file will be written.</param>
    ''' <returns>The string type cell as a string.</returns>
    Private Shared Function FormatStringTypeValue(value As Object, state As ExportState) As String
        ' Blank cells arrive as Nothing and become an empty field. The delimiter after them still
        ' keeps the later columns in place.
        If value Is Nothing Then
            Return String.Empty
        End If
        ' The pattern is the character class [CR LF]. Each character becomes one space, so "a"
        ' CRLF "b" becomes "a  b" and every sheet row stays on one file line.
        Dim extractedValue As String = Regex.Replace(value.ToString(), String.Format("[{0}]", vbCrLf), " ", RegexOptions.Multiline)
        If state.IsQuotedStringsChecked OrElse extractedValue.Contains(state.FieldDelimiter) Then
            ' Embedded quotes are doubled before wrapping, so the outer quotes are not doubled
            ' too. For example, He said "hi" becomes "He said ""hi""".
            extractedValue = extractedValue.Replace(DoubleQuote, EscapedDoubleQuote)
            extractedValue = String.Format("{0}{1}{2}", DoubleQuote, extractedValue, DoubleQuote)
        End If
        Return extractedValue
    End Function

    ''' <summary>
    ''' Identify if a cell contains a value in scientific notation.
    ''' </summary>
    ''' <param name="extracted">Extracted value as string.</param>
    ''' <returns>True if string contains a value in scientific notation; false otherwise.</returns>
    Private Shared Function IsCellScientificNotation(extracted As String) As Boolean
        ' A match needs an exponent part. "1.5E-07" matches, while "123.45" does not.
        Return (New Regex("[+\-]?\d+(?:\.\d*)?(?:[eE][+\-]?\d+)")).Match(extracted).Success
    End Function

    ''' <summary>
    ''' Launch a dialog to browse to the location of the file to save the Export text file. Ensure that the
    ''' browse button is disabled while the dialog is launched.
    ''' </summary>
    ''' <param name="sender">The sender of the event.</param>
    ''' <param name="e">The arguments of the event.</param>
    Private Sub QAbtnBrowse_OnClick(sender As Object, e As RoutedEventArgs)
        Try
            ' The dialog starts from the current path. An empty result means the user cancelled
            ' and the path is kept.
            Dim selectedFile As String = FileNameHelper.GetSaveFileName(New SaveDialogInfo(QAtxtFileName.Value, "TXT Files|*.txt", "Save Exported Sheet As"))
            If Not String.IsNullOrEmpty(selectedFile) Then
                QAtxtFileName.Value = selectedFile
            End If
        Catch ex As Exception
            Logger.LogError("Failed to Open SaveAs Dialog.", ex)
            iScreen.DMMsgBox("", "Failed to open SaveAs Dialog. If this issue persists please contact Fabrikam.")
        End Try
    End Sub

    ''' <summary>
    ''' Export the current Excel Sheet as a text file.
    ''' </summary>
    ''' <param name="sender">The sender of the event.</param>
    ''' <param name="e">The arguments of the event.</param>
    Private Sub QAbtnOk_OnClick(sender As Object, e As RoutedEventArgs)
        Dim state As New ExportState
        Try
            ' IsChecked is nullable, and GetValueOrDefault treats Nothing as unchecked.
            If QArbtnDelimiterTab.IsChecked.GetValueOrDefault()
                state.FieldDelimiter = vbTab
            ElseIf QArbtnDelimiterSpace.IsChecked.GetValueOrDefault()
                state.FieldDelimiter = " "c
            ElseIf QArbtnDelimiterCustom.IsChecked.GetValueOrDefault()
                ' The custom text is used as typed and may be longer than one character. Empty and
                ' double-quote values are blocked by ValidateCustomDelimiter disabling OK.
                state.FieldDelimiter = QAtxtDelimeterCustomVal.Value
            Else
                iScreen.DMMsgBox("", "Delimiter Character is not selected.", MsgBoxStyle.OkOnly, "Delimiter Character")
                Return
            End If
            state.TextFileName = QAtxtFileName.Value
            state.IsQuotedStringsChecked = QAchkboxQuotedStrings.IsChecked.Value

            ' The dialog closes only on success, so a failed export can be retried with another
            ' path or delimiter.
            If ExportVisibleValuesToFile(state) Then
                Me.Close()
            Else
                Return
            End If

            ' Checked after Close, so the warning follows the closed dialog.
            If state.HasExponent Then
                Dim message = "The sheet was successfully exported." & vbCrLf &
                              "Some of the cells contained underlying values with precision too large to export and therefore were exported in scientific format."
                iScreen.DMMsgBox("", message, MsgBoxStyle.OkOnly, "Export Completed with Warnings")
            End If
        Catch ex As Exception
            Logger.LogError("Failed to Export Sheet on OK.", ex)
            iScreen.DMMsgBox("", "Failed to Export Sheet. If this issue persists please contact Fabrikam.", MsgBoxStyle.OkOnly, "Export Sheet Failed")
        End Try
    End Sub

    ''' <summary>
    ''' Initialize the value of the Export text file path by concatenating the subfolder of the default directory with the 
    ''' name of the current workbook.
    ''' </summary>
    ''' <param name="sender">The sender of the event.</param>
    ''' <param name="e">The arguments of the event.</param>
    Private Sub QAtxtFileName_OnInitialized(sender As Object, e As EventArgs)
        Try
            ' For workbook "Book1.xlsx" the path is the iFileLocations() directory, then
            ' Templates, then Book1.txt. On failure the error is only logged and the field stays
            ' empty.
            QAtxtFileName.Value = $"{Path.Combine(mDOM.oDMVBLib.iFileLocations().RalroMexRootPath, "Templates", Path.GetFileNameWithoutExtension(ExcelApplication.GetActiveApplication().ActiveWorkbookName))}.txt"
        Catch ex As Exception
            Logger.LogError($"Failed to Initialize {NameOf(QAtxtFileName)}.", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Validate Delimiter on TextChanged Event.
    ''' </summary>
    ''' <param name="sender">The sender of the event.</param>
    ''' <param name="e">The arguments of the event.</param>
    Private Sub QAtxtDelimeterCustomVal_OnTextChanged(sender As Object, e As TextChangedEventArgs)
        Try
            ValidateCustomDelimiter()
        Catch ex As Exception
            Logger.LogError($"Exception in handling change to {NameOf(QAtxtDelimeterCustomVal)}.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Validate Delimiter on Checked Event.
    ''' </summary>
    ''' <param name="sender">The sender of the event.</param>
    ''' <param name="e">The arguments of the event.</param>
    Private Sub QArbtnDelimiterCustom_OnCheckedStatusChanged(sender As Object, e As RoutedEventArgs)
        Try
            ValidateCustomDelimiter()
        Catch ex As Exception
            Logger.LogError("Exception in handling change to Delimiter RadioButton selection.", ex)
        End Try
    End Sub

    Private Sub ValidateCustomDelimiter()
        ' TextChanged and CheckedStatusChanged can fire during InitializeComponent, when XAML sets
        ' IsChecked="True" and Value=",". The error label is declared after these controls, so it
        ' can still be Nothing then, and the check is skipped.
        If QAlblCustomDelimiterError Is Nothing Then
            Return
        End If
        ' The error state is reset first, so it clears when the value becomes valid or another
        ' delimiter is chosen.
        ErrorVisibility =Windows.Visibility.Collapsed
        IsOkayEnabled = True
        If Not QArbtnDelimiterCustom.IsChecked.HasValue
            Return
        End If
        If Not QArbtnDelimiterCustom.IsChecked.Value
            Return
        End If

        ' An empty delimiter would run every field of a row together.
        If QAtxtDelimeterCustomVal.Value = ""
            DelimiterErrorText = "Custom delimiter cannot be empty"
            ErrorVisibility =Windows.Visibility.Visible
            IsOkayEnabled = False
            Return
        End If

        ' A lone double quote is the quoting character itself, so quoted fields could not be told
        ' apart from delimiters.
        If QAtxtDelimeterCustomVal.Value = DoubleQuote
            DelimiterErrorText =  $"{DoubleQuote} is not allowed as a custom delimiter"
            ErrorVisibility =Windows.Visibility.Visible
            IsOkayEnabled = False
            Return
        end if

    End Sub
#Region "Property Changed"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName fills in the property name, so setters call this without arguments.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(<System.Runtime.CompilerServices.CallerMemberNameAttribute()>
                                                Optional ByVal propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class
