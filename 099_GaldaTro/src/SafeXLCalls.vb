' These are thin wrappers around Excel interop calls that can raise COM errors. Every member wraps
' its call in Try and turns a failure into Nothing, 0, False or a no-op, sometimes with a debug or
' warning log entry. Callers therefore test the result instead of catching exceptions. Most
' members carry DebuggerStepThrough, so stepping through code passes over them without entering
' the wrapped call.
Imports EvtaTra.Utilities
Imports GaldaTro.HostAppUtils
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Name = Microsoft.Office.Interop.Excel.Name

Public Class SafeXLCalls

    ''' <summary>
    ''' This is an untyped instance property. The getter turns a failure into 0, and the setter
    ''' ignores 0. For example, if a failed read yields 0 and that value is written back,
    ''' Calculation is left unchanged instead of being set to an invalid mode.
    ''' </summary>
    Public Property Calculation()
        <DebuggerStepThrough>
        Get
            Try
                Return HostApp.Calculation
            Catch
                Return 0
            End Try
        End Get

        <DebuggerStepThrough>
        Set(value)
            Try
                If value <> 0 Then HostApp.Calculation = value
            Catch
            End Try
        End Set
    End Property

    <DebuggerStepThrough>
    Public Shared Function GetDefinedNameForRange(range As Range) As Name
        Try
            ' Any failure reading the range's Name is reported as Nothing, so callers can't tell
            ' "no defined name" apart from an error.
            Return CType(range.Name, Name)
        Catch
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Sub TrySetFormula(cell As Range, formula As String)
        Try
            If cell Is Nothing Then
                Logger.LogDebug($"Cell is nothing when trying to set formula on it.")
                Return
            End If
            ' FORMULA could have a circular reference, ignore it
            cell.Formula = formula
        Catch ex As Exception
            ' The early return guarantees cell is not Nothing here. Failures are only logged at
            ' debug level, and the caller is not told the formula wasn't set.
            Logger.LogDebug($"Set formula [{formula}] to [{cell.Address}] failed due to {ex.Message}")
        End Try
    End Sub

    <DebuggerStepThrough>
    Public Shared Function TryGetCustomDocumentProperties(workbook As Workbook, param As String) As Object
        Try
            Dim customDocumentProperties = workbook.CustomDocumentProperties
            ' Indexing by a property name that doesn't exist fails, so Nothing means the property
            ' is absent or unreadable.
            Return customDocumentProperties(param)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetWorksheet(workbook As Microsoft.Office.Interop.Excel.Workbook,
                                           worksheetName As String) As Microsoft.Office.Interop.Excel.Worksheet
        Try
            Return CType(workbook.Worksheets(worksheetName), Microsoft.Office.Interop.Excel.Worksheet)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetSpecialCells(range As Range, type As XlCellType) As Range
        Try
            If range Is Nothing Then Return Nothing
            ' Excel raises an error when no cell matches the type, so Nothing here also covers "no
            ' such cells".
            Return range.SpecialCells(type)
        Catch ex As Exception
            Logger.LogDebug($"Cannot get special cells from range {range.Address} with type {type}")
            Return Nothing
        End Try
    End Function

    Public Shared Function TryGetSpecialCellCount(range As Range, type As XlCellType) As Integer
        Try
            ' Returns 0 for a Nothing range, for no matches, or for a failure. For instance, a
            ' range with no blank cells gives 0 through the Nothing path.
            Dim foundCells = TryGetSpecialCells(range, type)
            If foundCells Is Nothing Then Return 0
            Return foundCells.Cells.Count
        Catch ex As Exception
            Logger.LogDebug($"Cannot get special cells from range {range.Address} with type {type}")
        End Try
        Return 0
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryAddDocumentProperty(properties As Microsoft.Office.Core.DocumentProperties,
                                           name As String,
                                           linkToContent As Boolean, type As Object, value As Object) As Object
        Try
            ' A missing collection returns Nothing without logging, unlike a failure in Add.
            If properties Is Nothing Then Return Nothing
            Return properties.Add(name, linkToContent, type, value)
        Catch ex As Exception
            Logger.LogDebug("Failed to add document property.")
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetUndoCaption(index As Integer) As String
        Try
            ' Whatever oMenu.UndoButton() returns is indexed by position, and any failure gives
            ' Nothing.
            Return oMenu.UndoButton()(index)
        Catch ex As Exception
            Logger.LogDebug("Failed to get undo caption with index: " & index.ToString())
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetWorkbook(app As Excel.Application, workbookName As String) As Excel.Workbook
        Try
            ' Looking up a workbook that isn't open under this name fails, which yields Nothing.
            Return app.Workbooks.Item(workbookName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetName(workbook As Workbook, name As String) As Name
        Try
            Return workbook.Names.Item(name)
        Catch
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetRangeByAddress(hostApp As Microsoft.Office.Interop.Excel.Application, address As String) As Range
        Try
            ' Unlike most wrappers here, this one logs a warning with the exception, because an
            ' unresolvable address is treated as notable.
            Return hostApp.Range(address)
        Catch ex As Exception
            Logger.LogWarning("Failed to get range from address: " & address, ex)
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Sub TryUngroupRows(range As Range)
        Try
            ' A failed ungroup is logged as a warning and otherwise ignored.
            range.Ungroup()
        Catch ex As Exception
            Logger.LogWarning("Failed to ungroup rows", ex)
        End Try
    End Sub

    <DebuggerStepThrough>
    Public Shared Function TrySetScreenUpdating(hostApp As Microsoft.Office.Interop.Excel.Application, enableScreenUpdating As Boolean) As Integer
        Try
            ' The setting is best-effort; a failure is swallowed without any log entry.
            hostApp.ScreenUpdating = enableScreenUpdating ' in rare cases this could cause a crash
        Catch ex As Exception
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetParentGroup(vShape As Microsoft.Office.Interop.Excel.Shape) As Microsoft.Office.Interop.Excel.Shape
        Try
            ' A failure, including for a shape that is not part of a group, gives Nothing.
            Return vShape.ParentGroup
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetSelectedShapeRange(hostApp As Microsoft.Office.Interop.Excel.Application) As Microsoft.Office.Interop.Excel.ShapeRange
        Try
            ' Selection is late-bound. When the selection has no ShapeRange, such as a cell range,
            ' the member access fails and Nothing is returned.
            Return hostApp.Selection.ShapeRange
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetParentGroupFromShapeRange(vShapeRange As Microsoft.Office.Interop.Excel.ShapeRange, ByRef rParentGroup As Microsoft.Office.Interop.Excel.Shape) As Boolean
        Try
            ' Returns True only when a group actually came back. On failure the ByRef result is
            ' reset to Nothing, so callers never see a value left over from an earlier call.
            rParentGroup = vShapeRange.ParentGroup
            Return rParentGroup IsNot Nothing
        Catch ex As Exception
            rParentGroup = Nothing
            Return False
        End Try
    End Function
End Class
