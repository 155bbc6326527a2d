' Message texts for a tool that copies one chart's formatting and applies it to other charts. They
' cover no selection, several selected charts, mismatched or axis-less chart types, and chart
' sheets whose size cannot change.
Option Strict On
Option Explicit On

Imports Microsoft.Office.Core

Namespace ChartTool
Public Module ChartToolConst


    ''' <summary>
    ''' Every piece joined with &amp; is a literal, so the whole text folds into one compile-time
    ''' Const.
    ''' </summary>
    Public Const IncompatibleChartTypes As String = "The selected chart does not have " & _
        "the same chart type as the original chart.  The formatting could not be applied " & _
        "to the axes and gridlines."

    Public Const ChartDoesntContainAxisAndGridlines As String = "This chart type does not have " & _
        "axes or gridlines. Formatting cannot be applied."

    Public Const MultipleChartsAxisAndGridlines As String = "There are multiple charts " & _
        "selected.  The formatting of axes and gridlines will only be applied to charts " & _
        "of the same chart type as the original."

    Public Const CopyChartFormatting As String = "You must pickup the formatting of a " & _
        "chart by using the 'Copy Chart Info' tool before you can apply the formatting to " & _
        "other charts."

    Public Const NoChartSelected As String = "No chart is selected."

    Public Const CopyMultipleChartInfo As String = "You can only copy chart information " & _
        "from one chart at a time. Please select a single chart."

    Public Const ChartSheetSizeLockedMessage As String =
        "The size of chart sheets cannot be changed. Size will not be applied to the chart."

End Module
End Namespace
