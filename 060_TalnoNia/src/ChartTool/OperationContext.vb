Namespace ChartTool

''' <summary>
'''  Consolidates responses to a Chart operation
''' </summary>
''' <remarks></remarks>
Public Class OperationContext
    ''' <summary>
    ''' Flags start as False and are set during a chart operation. Nothing here resets them.
    ''' </summary>
    Public IncompatibleChartTypesCompared As Boolean

    Public ChartDoesntContainAxisAndGridlines As Boolean
    Public HaveChangedSelection As Boolean
    Public IsChartSheet As Boolean
    Public IsPastingAll As Boolean
End Class

End Namespace
