Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop

Namespace ChartTool

Partial Public Class ChartTool

    ''' <summary>
    ''' Shared, so one copied chart's info serves every later paste, and each new copy replaces it.
    ''' It is Nothing until a chart has been copied.
    ''' </summary>
    Private Shared _chartInfo As ChartInfo

    ''' <summary>
    ''' Read this only after a chart has been copied, because _chartInfo is Nothing before that.
    ''' </summary>
    Public Shared ReadOnly Property ChartResult As OperationContext
        Get
            Return _chartInfo.ChartResult
        End Get
    End Property

    ''' <summary>
    ''' Signature of one paste step, so RunTask can apply the same step to each chart.
    ''' </summary>
    Private Delegate Sub Task(ByVal vChart As Excel.Chart)

    Private Shared Sub NoChartSelectedMessage()
        DMVBLibB.iScreen.DMMsgBox("", "No chart is selected.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
    End Sub

    Private Shared Sub CopyMultipleChartInfoMessage()
        DMVBLibB.iScreen.DMMsgBox("", "You can only copy chart information from one chart at a time. Please select a single chart.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
    End Sub


    ''' <summary>
    ''' Each public entry runs one paste step through RunTask by way of the matching private
    ''' wrapper.
    ''' </summary>
    Public Shared Sub PasteAllFormattingForCharts()
        RunTask(AddressOf PasteAllFormatting)
    End Sub

    Public Shared Sub PasteChartSizingForCharts()
        RunTask(AddressOf PasteChartSizing)
    End Sub

    Public Shared Sub PasteBordersForCharts()
        RunTask(AddressOf PasteBorders)
    End Sub

    Public Shared Sub PasteAxesGridlinesForCharts()
        RunTask(AddressOf PasteAxesAndGridlines)
    End Sub

    Public Shared Sub PasteFontsTextSizeForCharts()
        RunTask(AddressOf PasteFontsAndTextSize)
    End Sub

    Public Shared Sub PasteAreaFillsForCharts()
        RunTask(AddressOf PasteAreaFills)
    End Sub

    Public Shared Sub ApplySourceChartFormattingForCharts()
        RunTask(AddressOf ApplySourceChartFormatting)
    End Sub

    ''' <summary>
    ''' These wrappers call the shared _chartInfo directly and do not check it for Nothing
    ''' themselves.
    ''' </summary>
    Private Shared Sub PasteAllFormatting(ByVal vChart As Excel.Chart)
        _chartInfo.PasteAllFormatting(vChart)
    End Sub

    Private Shared Sub PasteChartSizing(ByVal vChart As Excel.Chart)
        _chartInfo.PasteChartSizing(vChart)
    End Sub

    Private Shared Sub PasteBorders(ByVal vChart As Excel.Chart)
        _chartInfo.PasteBorders(vChart)
    End Sub

    Private Shared Sub PasteAxesAndGridlines(ByVal vChart As Excel.Chart)
        _chartInfo.PasteAxesAndGridlines(vChart)
    End Sub

    Private Shared Sub PasteFontsAndTextSize(ByVal vChart As Excel.Chart)
        _chartInfo.PasteFontsAndTextSize(vChart)
    End Sub

    Private Shared Sub PasteAreaFills(ByVal vChart As Excel.Chart)
        _chartInfo.PasteAreaFills(vChart)
    End Sub

    Private Shared Sub ApplySourceChartFormatting(ByVal vChart As Excel.Chart)
        _chartInfo.ApplySourceChartFormatting(vChart)
    End Sub

    ''' <summary>
    ''' Returns False by default and tells the user to copy a chart's info first.
    ''' </summary>
    Private Shared Function ChartInfoExists() As Boolean
        If _chartInfo IsNot Nothing Then
            ChartInfoExists = True
        Else
            DMVBLibB.iScreen.DMMsgBox("", "You must pickup the formatting of a chart by using the 'Copy Chart Info' tool before you can apply the formatting to other charts.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
        End If
    End Function

    ''' <summary>
    ''' Without a selection the result is False. Otherwise ActiveChart alone decides it.
    ''' </summary>
    Private Shared Function IsActiveChartSelected() As Boolean
        If mDOM.HostApp.Selection IsNot Nothing Then
            Return mDOM.HostApp.ActiveChart IsNot Nothing
        End If
        Return False
    End Function

End Class

End Namespace
