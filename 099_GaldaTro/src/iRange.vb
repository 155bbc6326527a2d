' Helpers for Excel ranges and the selection. They turn a workbook and a sheet-qualified address
' into a Range, test containment, count cells, test for a whole sheet, read number formats and
' classify what a cell holds. Most methods catch their own errors and answer Nothing, False or 0
' instead of throwing, so callers must check results. RefRange goes through RangeFromAddr by
' workbook name, and GetSelection asks IsSelectionTypeRange about the host's selection.
#Region "Imports"
Imports Microsoft.Office.Interop
Imports EvtaTra.Utilities.Logger
#End Region

Partial Public Class iRange
    Public Shared Function RefRange(vWkb As Excel.Workbook, _
                             vSheetLevelAddr As String) _
                                                   As Excel.Range
        Try
            ' The argument checks throw inside the Try, so they too are logged and end as Nothing.
            If vWkb Is Nothing Then Throw New ArgumentNullException("vWkb")
            If String.IsNullOrEmpty(vSheetLevelAddr) Then Throw New ArgumentNullException("vSheetLevelAddr")

            Return RangeFromAddr(vWkb.Application, vWkb.Name, vSheetLevelAddr)
        Catch ex As Exception
            LogError("RefRange failed to obtain range", ex, 4)
            Return Nothing
        End Try
    End Function

    Public Shared Function RangeFromAddr(vXL As Excel.Application, _
                                         vWkbName As String, _
                                         vSheetLevelAddr As String) _
                                                                As Excel.Range
        Try
            If vXL Is Nothing Then Throw New ArgumentNullException("vXL")
            If String.IsNullOrEmpty(vWkbName) Then Throw New ArgumentNullException("vWkbName")
            If String.IsNullOrEmpty(vSheetLevelAddr) Then Throw New ArgumentNullException("vSheetLevelAddr")

            Dim vWkb = vXL.Workbooks(vWkbName)
            Dim vWksName As String
            ' The address is split into a sheet name, filled in through the ByRef argument, and
            ' the remaining address, which is then looked up on that sheet of the named workbook.
            Dim vRngAddr = mDOM.oDMVBLib.iString.StripWksName(vSheetLevelAddr, vWksName, True)
            Return CType(vWkb.Worksheets(vWksName), Excel.Worksheet).Range(vRngAddr)
        Catch e As Exception
            LogError("RangeFromAddr failed to obtain range", e, 4)
            Return Nothing
        End Try
    End Function
    Public Function InRange(vRangeToTest As Excel.Range, _
                            vRangeContainer As Excel.Range) _
                                                           As Boolean
        On Error GoTo ErrHandle
        ' Nothing on either side, or ranges on different sheets, leave the function with its
        ' default False.
        If vRangeToTest Is Nothing Or _
            vRangeContainer Is Nothing OrElse _
            vRangeToTest.Parent IsNot vRangeContainer.Parent Then Exit Function
        ' The union equals the container only when the tested range lies inside it; the empty
        ' arguments leave Union's optional arguments out. Example: container A1:C3 with B2 gives
        ' $A$1:$C$3, so True; with D4 it gives $A$1:$C$3,$D$4, so False.
        Dim vR = mDOM.HostApp.Union(vRangeToTest, _
                                    vRangeContainer, _
                                    , _
                                    , , _
                                    , , , , , , _
                                    , , , , , , , , , , _
                                    , , , , _
                                    , , )
        If vR.Address = vRangeContainer.Address Then Return True
ErrHandle:
    End Function


    Public Shared Function DMCellCount(vRange As Excel.Range) As Integer
        'Excel appears to have a range limit of 32,000 characters (where characters is the range name?)
        On Error GoTo ErrHandle
        If vRange Is Nothing Then Return 0
        Return CInt(vRange.Cells.Count)
ErrHandle:
        ' Error 6 is Visual Basic's overflow, raised when the count does not fit an Integer, as
        ' for a whole sheet. That case returns Integer.MaxValue, and any other error returns 0.
        If Err.Number = 6 Then Return Integer.MaxValue
    End Function

    Public Function RangeIsWorksheet(vRange As Excel.Range, _
                                     vSheet As Excel.Worksheet) _
                                                               As Boolean
        On Error GoTo ErrHandle
        ' Only addresses are compared, so a full-sheet range on any sheet matches; any error, such
        ' as a Nothing argument, returns False.
        If vRange.Address = vSheet.Cells.Address Then GoTo RangeIsThisWorksheet
        On Error GoTo ErrHandle
        Err.Clear()
        Exit Function
RangeIsThisWorksheet:
        Return True
ErrHandle:
        Err.Clear()
    End Function

    Public Shared Function IsNumberFormatGeneral(target As Excel.Range) As Boolean
        Try
            ' When NumberFormatLocal is not a string, as when the cells' formats differ, the
            ' answer is False. The comparison uses the local name of the General format.
            Dim nfStr = TryCast(target.NumberFormatLocal, String)
            Return nfStr IsNot Nothing AndAlso nfStr.Equals(HostApp.International(Excel.XlApplicationInternational.xlGeneralFormatName))
        Catch ex As Exception
            LogError("Failed to check number format", ex, 4)
            ' In the event of an exception, we definitely must return false. If wb is protected, Application.Interational calls also fail
            Return False
        End Try
    End Function




    Public Shared Sub GetSelection(ByRef rRange As Excel.Range, ByRef rChart As Excel.Chart, _
                       Optional ByRef rShapeRange As Excel.ShapeRange = Nothing)
        ' rRange is set only when the selection is a range, and rChart is looked up only when
        ' rRange is still Nothing, so pass rRange as Nothing. rShapeRange is always overwritten.
        If IsSelectionTypeRange(Nothing) Then
            rRange = CType(HostApp.Selection, Excel.Range)
        End If
        rShapeRange = SafeXLCalls.TryGetSelectedShapeRange(mDOM.HostApp)
        If rRange Is Nothing Then
            rChart = HostApp.ActiveChart
        End If
    End Sub

    ''' <summary>
    ''' Whether Excel's selection is a range (not a shape or chart).
    ''' </summary>
    Public Shared Function IsSelectionTypeRange(vSelection As Object) As Boolean
        ' A Nothing argument falls back to the host's current selection, and a missing host gives
        ' False.
        Return TypeOf If(vSelection, HostApp?.Selection) Is Excel.Range
    End Function

    ''' <summary>
    ''' What the cell holds: empty, text, a truth value, an error, a date, date-time or time (by its
    ''' number format), or a number.
    ''' </summary>
    Public Function CellType(range As Excel.Range) As iXLLibConst.DMCellType
        Dim value As Object = range.Value2
        If value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then Return iXLLibConst.DMCellType.CellEmpty
        If TypeOf value Is String Then Return iXLLibConst.DMCellType.CellText
        If TypeOf value Is Boolean Then Return iXLLibConst.DMCellType.CellBool
        ' Value2 hands error cells over as Integer, and numbers, dates and times as Double, so the
        ' number format decides among date, time and number below.
        If TypeOf value Is Integer Then Return iXLLibConst.DMCellType.CellErr
        If Not IsNumeric(value) Then Return iXLLibConst.DMCellType.CellUnknown
        Dim format = CStr(range.NumberFormat).ToLowerInvariant()
        ' Quoted text and bracketed parts are removed first so their letters don't count. Example:
        ' dd/mm/yyyy hh:mm has d, y and h, giving DateTime; mm:ss has m beside s, giving Time;
        ' 0.00 gives Numeric.
        Dim withoutText = Text.RegularExpressions.Regex.Replace(format, """[^""]*""|\[[^\]]*\]", "")
        Dim hasDate = withoutText.IndexOfAny({"d"c, "y"c}) >= 0 OrElse (withoutText.Contains("m") AndAlso Not withoutText.Contains("h") AndAlso Not withoutText.Contains("s"))
        Dim hasTime = withoutText.IndexOfAny({"h"c, "s"c}) >= 0
        If hasDate AndAlso hasTime Then Return iXLLibConst.DMCellType.CellDateTime
        If hasDate Then Return iXLLibConst.DMCellType.CellDate
        If hasTime Then Return iXLLibConst.DMCellType.CellTime
        Return iXLLibConst.DMCellType.CellNumeric
    End Function

    ''' <summary>
    ''' Gives the cells the font colour.
    ''' </summary>
    Public Sub ApplyFontColor(range As Excel.Range, color As Integer)
        range.Font.Color = color
    End Sub

    ''' <summary>
    ''' Whether a cell of the colour is recoloured: not when it is one of the exception colours
    ''' (vExceptionColors) that mark a link's failure.
    ''' </summary>
    Public Shared Function ShouldApplyColor(vFontColor As Object, vExceptionColors As Object) As Boolean
        If Not IsNumeric(vFontColor) Then Return True
        ' A colour that is not numeric, as for mixed font colours, is always recoloured.
        ' vExceptionColors must be a sequence of Integer for the cast to succeed.
        Return Not CType(vExceptionColors, IEnumerable(Of Integer)).Contains(CInt(vFontColor))
    End Function

    Friend Delegate Function CellTypeGetter(range As Excel.Range) As iXLLibConst.DMCellType
    Friend Delegate Sub FontColorApplier(range As Excel.Range, color As Integer)

    Public Enum InteriorColorReturnBehavior
        XlNoneForWhiteAndNoFillOtherwiseColor
        XlNoneForNoFillOtherwiseColor
        AlwaysColor
    End Enum
End Class
