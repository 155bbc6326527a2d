''' <summary>
''' How a chart inserted from the gallery links the number formats of its secondary Y axis, as
''' chosen last in the chart format dialog (fChartType); they hold for the session.
''' </summary>
Public Module ChartFormattingOptions
    ''' <summary>All number formats are linked.</summary>
    Public Property LinkNegativeFormats As Boolean
    ''' <summary>Only the axis format of the standard sign, top level only.</summary>
    Public Property LinkNegativeTopLevelOnly As Boolean = True
    ''' <summary>Only the format of the percent sign, top level only.</summary>
    Public Property LinkNegativeTopLevelOnlyAsPercent As Boolean
End Module
