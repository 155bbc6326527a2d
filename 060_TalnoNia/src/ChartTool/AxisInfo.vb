' Holds a read-only snapshot of one chart axis's formatting: fill, line, title, gridlines, tick
' marks, tick labels, scale and display units. A missing title or gridline set is held as a
' Nothing field, and the Has functions check for that.
Imports Microsoft.Office.Interop

Namespace ChartTool

Partial Public Class AxisInfo
    Public ReadOnly Fill As FillInfo
    Public ReadOnly Line As LineInfo
    Public ReadOnly AxisTitle As AxisTitleInfo
    Public ReadOnly MajorGridlines As LineInfo
    Public ReadOnly MinorGridlines As LineInfo
    Public ReadOnly ReversePlotOrder As Boolean
    Public ReadOnly TickLabelPosition As Excel.XlTickLabelPosition
    Public ReadOnly AxisBetweenCategories As Boolean
    Public ReadOnly TickLabels As TickLabelsInfo
    Public ReadOnly CategoryType As Excel.XlCategoryType
    Public ReadOnly MajorTickMark As Excel.XlTickMark
    Public ReadOnly MinorTickMark As Excel.XlTickMark
    Public ReadOnly ScaleType As Excel.XlScaleType
    Public ReadOnly DisplayUnit As Excel.XlDisplayUnit
    Public ReadOnly TickLabelSpacingIsAuto As Boolean
    Public ReadOnly TickLabelSpacing As Integer
    Public ReadOnly HasDisplayUnitLabel As Boolean

    ''' <summary>
    ''' True only when a title snapshot was stored. Callers check this before reading AxisTitle,
    ''' which is otherwise Nothing.
    ''' </summary>
    Public Function HasTitle() As Boolean
        Return Not AxisTitle Is Nothing
    End Function

    Public Function HasMajorGridlines() As Boolean
        Return Not MajorGridlines Is Nothing
    End Function

    Public Function HasMinorGridlines() As Boolean
        Return Not MinorGridlines Is Nothing
    End Function

End Class

End Namespace
