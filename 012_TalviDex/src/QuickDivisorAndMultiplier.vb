' Multiplies or divides every numeric cell of a range by a whole number and records one undo step
' around the whole edit. Constants are scaled in place. Formulas are wrapped as "=(...)*n" or
' "=(...)/n", except that a wrap of the opposite operation by the same number is stripped off
' instead, so dividing by 10 and then multiplying by 10 gives back the original formula. Screen
' updating is off while this runs and is turned back on even after an early return or an
' exception.
Imports BelreVo.Utilities.Office.Excel
Imports Excel = Microsoft.Office.Interop.Excel

Public Class QuickDivisorAndMultiplier


#Region "Properties"

    Private ReadOnly _undoRedo As DMInterfaces.IRedoUndoController
    Private ReadOnly _hotKeys As DMVBLibB.iHotKeys
    Private ReadOnly _hostApp As Microsoft.Office.Interop.Excel.Application

#End Region

#Region "Populate Properties"


    ''' Creates a new instance.
    ''' <param name="undoRedo">The undo controller.</param>
    Friend Sub New(
        ByVal undoRedo As DMInterfaces.IRedoUndoController,
        ByVal hotKeys As DMVBLibB.iHotKeys,
        ByVal hostApp As Microsoft.Office.Interop.Excel.Application)

        Me._undoRedo = undoRedo
        Me._hotKeys = hotKeys
        Me._hostApp = hostApp
    End Sub

#End Region

#Region "Public Methods"


    Public Sub QuickDivide(ByVal range As Excel.Range, ByVal denominator As Integer)
        Try
            Me.QuickMultiplyOrDivide(range, denominator, False)
        Catch
            Throw
        End Try
    End Sub

    Public Sub QuickMultiply(ByVal range As Excel.Range, ByVal multiplier As Integer)
        Try
            Me.QuickMultiplyOrDivide(range, multiplier, True)
        Catch
            Throw
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Multiplying looks for a trailing "/n" wrap and dividing looks for a trailing "*n" wrap, both
    ''' after "=(". The parsed tokens between the outer parentheses must all have Level above zero;
    ''' an empty inner list is logged and counts as no match.
    ''' </summary>
    Private Shared Function ShouldRemoveQuickMultiplierOrDivide(ByVal formula As String, ByVal multiplier As Integer, ByVal isMultiplier As Boolean) As Boolean
        If isMultiplier Then
            If Not formula.StartsWith("=(") OrElse Not formula.EndsWith("/" & multiplier) Then
                Return False
            End If
        Else
            If Not formula.StartsWith("=(") OrElse Not formula.EndsWith("*" & multiplier) Then
                Return False
            End If
        End If

        Dim emfla As New ExcelFormula(formula)
        ' The tokens between the opening "(" and the closing ")", operator and factor.
        Dim in_parens As IEnumerable(Of ExcelFormulaToken) = emfla.Skip(1).Take(emfla.Count - 4)
        Dim in_parens_array() As ExcelFormulaToken = in_parens.ToArray
        If Not in_parens_array.Any Then
            EvtaTra.Utilities.Logger.LogError("No inner tokens parsed from Excel formula. " & String.Format("Formula: {0}, Total Token Count: {1}", formula, emfla.Count))
            Return False
        End If

        Return in_parens_array.All(Function(t) t.Level > 0)
    End Function


    Private Sub QuickMultiplyOrDivide(ByVal range As Excel.Range, ByVal denominatorOrMultiplier As Integer, ByVal isMultiplier As Boolean)
        Try
            ' A factor of 1 or less changes nothing and records no undo step.
            If denominatorOrMultiplier <= 1 Then Return

            Me._hostApp.ScreenUpdating = False

            Me._undoRedo.CaptureGenericUndo(range, Me._hotKeys.ActionNameByActionID("RalroMexExcel.QuickDivide"))

            For Each target_cell As Excel.Range In range.Cells
                ' IsNumeric tests the cell's value, so a formula cell is included when its result
                ' is a number.
                If IsNumeric(target_cell.Value) Then
                    If target_cell.HasFormula Then
                        Dim original_formula As String = target_cell.Formula
                        If ShouldRemoveQuickMultiplierOrDivide(original_formula, denominatorOrMultiplier, isMultiplier) Then
                            ' Drops the "(" after "=", then cuts the ")", the operator and the
                            ' factor. Example: "=(A1+B1)/10" has length 11; after the first Remove
                            ' it is "=A1+B1)/10", and Remove(11 - 2 - 3) keeps the first 6
                            ' characters, "=A1+B1".
                            Dim new_formula As String = original_formula.Remove(1, 1).Remove(original_formula.Length - denominatorOrMultiplier.ToString().Length - 3)
                            GaldaTro.SafeXLCalls.TrySetFormula(target_cell, new_formula)
                        Else
                            Dim divMultOp As String = If(isMultiplier, "*", "/")
                            ' Example: "=A1+B1" multiplied by 10 becomes "=(A1+B1)*10".
                            Dim new_formula As String = String.Format("=({0}){1}", original_formula.Substring(1), divMultOp) & denominatorOrMultiplier
                            GaldaTro.SafeXLCalls.TrySetFormula(target_cell, new_formula)
                        End If
                    Else
                        ' Dividing a constant stores a Double, so 5 divided by 2 becomes 2.5.
                        Dim value As Double = target_cell.Value
                        If isMultiplier Then
                            value *= denominatorOrMultiplier
                        Else
                            value /= denominatorOrMultiplier
                        End If
                        target_cell.Value = value
                    End If
                End If
            Next

            Me._undoRedo.SetGenericUndo()
        Finally
            Me._hostApp.ScreenUpdating = True
        End Try
    End Sub

End Class
