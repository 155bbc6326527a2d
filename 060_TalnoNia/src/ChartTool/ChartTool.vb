' Provides shared entry points for copying one chart's formatting and pasting it onto other
' charts. CopyChartInfo stores a ChartInfo snapshot of the single selected chart in a shared
' field. Each public Paste entry point passes a private wrapper to RunTask. The wrapper forwards
' to the ChartInfo method of the same name. RunTask checks that a snapshot exists and gathers the
' selected charts. It resets the per-run state on the snapshot and runs the step on each chart. It
' then reports the flags the steps set and restores the selection if a step moved it.
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop

Namespace ChartTool

Partial Public Class ChartTool

    ''' <summary>
    ''' Stays Nothing until CopyChartInfo succeeds. After that it is shared by every later paste
    ''' run.
    ''' </summary>
    Private Shared _chartInfo As ChartInfo

    ''' <summary>
    ''' Exposes the current run's context so that paste steps such as FillInfo.ResetAxisFormatting
    ''' can set flags for RunTask to report.
    ''' </summary>
    Public Shared ReadOnly Property ChartResult As OperationContext
        Get
            Return _chartInfo.ChartResult
        End Get
    End Property

    ''' <summary>
    ''' RunTask takes this signature, so one loop can apply any of the paste steps.
    ''' </summary>
    Private Delegate Sub Task(ByVal vChart As Excel.Chart)

    Private Shared Sub NoChartSelectedMessage()
        DMVBLibB.iScreen.DMMsgBox("", "No chart is selected.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
    End Sub

    Private Shared Sub CopyMultipleChartInfoMessage()
        DMVBLibB.iScreen.DMMsgBox("", "You can only copy chart information from one chart at a time. Please select a single chart.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
    End Sub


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
    ''' When nothing has been copied yet, the user is told, and the function returns its default
    ''' value, False.
    ''' </summary>
    Private Shared Function ChartInfoExists() As Boolean
        If _chartInfo IsNot Nothing Then
            ChartInfoExists = True
        Else
            DMVBLibB.iScreen.DMMsgBox("", "You must pickup the formatting of a chart by using the 'Copy Chart Info' tool before you can apply the formatting to other charts.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
        End If
    End Function

    ''' <summary>
    ''' Needs both a selection and an active chart. With no selection at all it returns False.
    ''' </summary>
    Private Shared Function IsActiveChartSelected() As Boolean
        If mDOM.HostApp.Selection IsNot Nothing Then
            Return mDOM.HostApp.ActiveChart IsNot Nothing
        End If
        Return False
    End Function


    ''' <summary>
    ''' Copies the formatting of the one selected chart, for the paste tools to apply to others.
    ''' </summary>
    Public Shared Sub CopyChartInfo()
        ' A count above one or of zero only shows a message. Exactly one chart replaces any
        ' earlier snapshot.
        Dim vCharts = SelectedCharts()
        If vCharts.Count > 1 Then
            CopyMultipleChartInfoMessage()
        ElseIf vCharts.Count = 0 Then
            NoChartSelectedMessage()
        Else
            _chartInfo = New ChartInfo(vCharts(0))
        End If
    End Sub

    ''' <summary>
    ''' Applies one paste step to each selected chart, then tells the user what could not be
    ''' applied and puts back a selection that the step moved.
    ''' </summary>
    Private Shared Sub RunTask(ByVal vTask As Task)
        If Not ChartInfoExists() Then Exit Sub
        Dim vCharts = SelectedCharts()
        If vCharts.Count = 0 Then
            NoChartSelectedMessage()
            Exit Sub
        End If
        ' These are reset before any step runs, so flags from an earlier run do not carry over.
        ' The selection is saved before a step can change it.
        _chartInfo.NumberOfCharts = vCharts.Count
        _chartInfo.ChartResult = New OperationContext
        _chartInfo.OriginalSelection = mDOM.HostApp.Selection
        For Each vChart In vCharts
            ' A failure on one chart is logged, and the loop moves on to the remaining charts.
            Try
                vTask(vChart)
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        Next
        Dim vResult = _chartInfo.ChartResult
        If vResult.IncompatibleChartTypesCompared Then
            ' The wording depends on the chart count. More than one chart gets the multiple-charts
            ' message. A single chart gets the incompatible-types message.
            DMVBLibB.iScreen.DMMsgBox("", If(_chartInfo.NumberOfCharts > 1, ChartToolConst.MultipleChartsAxisAndGridlines, ChartToolConst.IncompatibleChartTypes), MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
        End If
        If vResult.ChartDoesntContainAxisAndGridlines Then DMVBLibB.iScreen.DMMsgBox("", ChartToolConst.ChartDoesntContainAxisAndGridlines, MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
        If vResult.IsChartSheet Then DMVBLibB.iScreen.DMMsgBox("", ChartToolConst.ChartSheetSizeLockedMessage, MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
        ' The selection is restored only when a step reported that it moved the selection and a
        ' selection was saved. A failed restore is logged.
        If vResult.HaveChangedSelection AndAlso _chartInfo.OriginalSelection IsNot Nothing Then
            Try
                _chartInfo.OriginalSelection.Select()
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The active chart, or else the charts of the selected chart objects.
    ''' </summary>
    Private Shared Function SelectedCharts() As List(Of Excel.Chart)
        Dim vCharts As New List(Of Excel.Chart)
        ' An active chart takes precedence, so only that chart is returned and the selected shapes
        ' are not scanned.
        If IsActiveChartSelected() Then
            vCharts.Add(mDOM.HostApp.ActiveChart)
            Return vCharts
        End If
        Try
            Dim vSelection As Object = mDOM.HostApp.Selection
            If vSelection Is Nothing Then Return vCharts
            ' ShapeRange is read late-bound. Shapes that hold no chart are skipped.
            For Each vShape In vSelection.ShapeRange
                If vShape.HasChart Then vCharts.Add(vShape.Chart)
            Next
        Catch
            ' A selection without shapes (a range) holds no chart.
        End Try
        Return vCharts
    End Function

End Class

End Namespace
