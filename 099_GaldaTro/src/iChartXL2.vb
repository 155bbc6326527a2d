Option Explicit On

Imports EvtaTra.Utilities
Imports Excel = Microsoft.Office.Interop.Excel


Partial Public Class iChartXL2
    ''' <summary>
    ''' The values are numeric XlChartType codes, so membership can be tested by Enum.IsDefined on
    ''' the cast integer.
    ''' </summary>
    Friend Enum NewExcel2016ChartTypes
        xlTreemap = 117
        xlHistogram = 118
        xlWaterfall = 119
        xlSunburst = 120
        xlBoxWhisker = 121
        xlPareto = 122
        xlFunnel = 123
        xlRegionMap = 140
    End Enum

    ''' <summary>
    ''' Returns whether the given chart is the various types of new charts
    ''' added to Excel 2016.
    ''' </summary>
    ''' <param name="chart">Chart to check whether its type is one of the new Excel 2016 ones.</param>
    ''' <returns>Whether the given chart is of a newly added Excel 2016 type.</returns>
    ''' <exception cref="ArgumentNullException">Throws ArgumentNullException if the passed-in chart is Nothing.</exception>
    Public Shared Function IsNewExcel2016ChartType(chart As Excel.Chart) As Boolean
        ' Errors, including a null chart, are logged and then rethrown to the caller.
        Try
            If chart Is Nothing Then
                Throw New ArgumentNullException("chart")
            End If
            Dim chartTypeValue As Integer = CInt(chart.ChartType)
            Return [Enum].IsDefined(GetType(NewExcel2016ChartTypes), chartTypeValue)
        Catch ex As Exception
            Logger.LogError(ex)
            Throw ' Rethrow
        End Try
    End Function

    Partial Private Class TemporaryChartActivator
        Inherits EvtaTra.DisposableBase
        ''' <summary>
        ''' These fields hold the chart and the border, selection, active-chart and workbook hidden
        ''' or saved state recorded around activation.
        ''' </summary>
        Dim _chartToCopy As Excel.Chart
        Dim _shouldRemoveOutsideBorder As Boolean


        ' Variables to store the initial border of the active chart
        Private _borderLineStyle As Integer

        ' Variables to store the state of the selected and inactive
        ' ranges and charts before we call Activate on a chart
        Private _selectedRange As Excel.Range
        Private _selectedChart As Excel.Chart
        Private _originalInactiveRange As Excel.Range
        Private _originalInactiveChart As Excel.Chart

        ' Variables for tracking whether a workbook was hidden
        ' or saved
        Private _wkb As Excel.Workbook
        Private _isWkbHidden As Boolean
        Private _isWkbSaved As Boolean

        ''' <summary>
        ''' Shows the chart's workbook, remembers what was selected there and activates the chart
        ''' (its outside border hidden when asked), for a picture of it.
        ''' </summary>
        Public Sub New(chartToCopy As Excel.Chart, shouldRemoveOutsideBorder As Boolean)
            _chartToCopy = chartToCopy
            _shouldRemoveOutsideBorder = shouldRemoveOutsideBorder
            Dim parent As Object = chartToCopy.Parent
            _wkb = If(TypeOf parent Is Excel.Workbook, parent, parent.Parent.Parent)
            _isWkbHidden = iWorkbook.WkbIsHidden(_wkb)
            _isWkbSaved = _wkb.Saved
            If iRange.IsSelectionTypeRange(Nothing) Then _originalInactiveRange = HostApp.Selection
            _originalInactiveChart = HostApp.ActiveChart
            If _isWkbHidden Then oWorkbook.WkbHide(_wkb, False)
            If TypeOf parent Is Excel.ChartObject Then
                CType(parent, Excel.ChartObject).Activate()
            Else
                chartToCopy.Activate()
            End If
            _selectedChart = HostApp.ActiveChart
            If shouldRemoveOutsideBorder Then
                _borderLineStyle = chartToCopy.ChartArea.Border.LineStyle
                chartToCopy.ChartArea.Border.LineStyle = Excel.XlLineStyle.xlLineStyleNone
            End If
        End Sub

        ''' <summary>
        ''' Puts the border, the selection and the workbook's hidden and saved state back.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            If _shouldRemoveOutsideBorder Then _chartToCopy.ChartArea.Border.LineStyle = _borderLineStyle
            If _originalInactiveRange IsNot Nothing Then _originalInactiveRange.Select()
            If _isWkbHidden Then oWorkbook.WkbHide(_wkb, True)
            _wkb.Saved = _isWkbSaved
        End Sub

    End Class

    ''' <summary>
    ''' If possible, activates the given chart and copies a picture of it.
    ''' Will remove the outside border if requested.
    ''' </summary>
    ''' <param name="chartToCopy">The chart to copy</param>
    ''' <param name="shouldCopyWithXLPrinter">Whether to copy with xlPrinter prop (true) or screen (false)</param>
    ''' <returns>-1 if success, Err code otherwise</returns>
    ''' <remarks>If chartToCopy is not the active chart this function will
    ''' attempt to activate the chart, and restore the selected state
    ''' and active chart state when it is done.</remarks>
    Public Function TakeChartPicture(chartToCopy As Excel.Chart,
                                shouldCopyWithXLPrinter As Boolean,
                                Optional shouldRemoveOutsideBorder As Boolean = False,
                                Optional forPowerPoint As Boolean = False) As Integer

        ' -1 means success; 67 is returned for a null chart or any exception; CopyChartPicture can
        ' also return 79.
        Try
            'If the chart is not valid then return err code
            If chartToCopy Is Nothing Then
                Logger.LogError("Can't take chart picture: chart object is not set")
                Return 67
            End If
            Logger.LogDebug(
                String.Format("shouldCopyWithXLPrinter={0}, shouldRemoveOutsideBorder={1}, forPowerPoint={2}", shouldCopyWithXLPrinter, shouldRemoveOutsideBorder, forPowerPoint))

            Dim retVal As Integer
            ' Copying inside Using ensures the activator is disposed even when the copy throws or
            ' fails.
            Using chartActivator = New TemporaryChartActivator(chartToCopy, shouldRemoveOutsideBorder)
                retVal = CopyChartPicture(chartToCopy, shouldCopyWithXLPrinter)
            End Using
            Return retVal
        Catch ex As Exception
            Logger.LogError(ex)
            Return 67
        End Try
    End Function

    ''' <summary>
    ''' Returns 79 only when a newer chart type sits on a chart sheet. Any other failure returns 67.
    ''' </summary>
    Private Function CopyChartPicture(chartToCopy As Excel.Chart, shouldCopyWithXLPrinter As Boolean) As Integer
        Dim copyNew2016ChartAsChartSheetFailed As Boolean
        Try
            Dim copyRange As Object = Me.GetChartObjectToCopy(chartToCopy,
                                                              copyNew2016ChartAsChartSheetFailed)
            If copyRange Is Nothing Then
                If copyNew2016ChartAsChartSheetFailed Then
                    Return 79
                End If
                Return 67
            End If

            'before we actually copy the picture, let's make sure the clipboard is empty
            mDOM.ClearoutClipboard()

            Dim copySucceeded As Boolean
            ' Only the printer path passes mDOM.ChartsImgWriter(); the screen path passes False.
            If shouldCopyWithXLPrinter Then
                copySucceeded = mDOM.CopyPictureAvoidError(
                    copyRange,
                    Excel.XlPictureAppearance.xlPrinter,
                    Excel.XlCopyPictureFormat.xlPicture,
                    Excel.XlPictureAppearance.xlScreen,
                    mDOM.ChartsImgWriter())
            Else
                copySucceeded = mDOM.CopyPictureAvoidError(
                    copyRange,
                    Excel.XlPictureAppearance.xlScreen,
                    Excel.XlCopyPictureFormat.xlPicture,
                    Excel.XlPictureAppearance.xlScreen,
                    False)
            End If

            ' A copy that reports failure falls through to the shared failure log and code 67.
            If copySucceeded Then
                Logger.LogDebug("CopyChartPicture succeeded")
                Return -1
            End If

        Catch ex As Exception
            Logger.LogError(ex)
            ' And fall through to return the error code
        End Try
        Logger.LogError("CopyChartPicture failed")
        Return 67
    End Function

    ''' <summary>
    ''' Newer chart types are copied through the first shape of their ChartObject, and other charts
    ''' through the chart itself. An Unknown parent or an exception returns Nothing without setting
    ''' the flag, so the caller reports 67.
    ''' </summary>
    Private Function GetChartObjectToCopy(originalChart As Excel.Chart,
                                          ByRef rCopyNew2016ChartAsChartSheetFailed As Boolean) As Object
        Dim chartTypeValue As Integer
        Try
            ' Read before the type check so that the catch block can log it. If reading the type
            ' itself throws, 0 is logged.
            chartTypeValue = CInt(originalChart.ChartType)
            If IsNewExcel2016ChartType(originalChart) Then
                Select Case iChartXL.GetChartType(originalChart)
                    Case ChartType.ChartAsObject
                        ' Equivalent to Parent.Shapes("Chart Area").CopyPicture
                        Return originalChart.Parent.ShapeRange(1)
                    Case ChartType.ChartAsSheet
                        ' CopyPicture on worksheet doesn't exist,
                        ' and can leave an invisible chart
                        ' sheet if the code it went down prior to
                        ' implementing this code (where
                        ' originalChart.CopyPicture was called)
                        rCopyNew2016ChartAsChartSheetFailed = True
                        Logger.LogError("There is no corresponding Shape for chart sheets; failed to get chart object to copy for new Excel 2016 chart type")
                        Return Nothing
                End Select
            Else
                Return originalChart
            End If
        Catch ex As Exception
            Logger.LogError(String.Format("Failed to get appropriate Shape or Chart object to copy for XlChartType {0}", chartTypeValue), ex)
            'Fall through
        End Try
    End Function


    ''' <summary>
    ''' The workbook that holds the chart: a chart sheet's parent, or the workbook of the sheet
    ''' that holds an embedded chart's chart object.
    ''' </summary>
    Public Function ParentWorkbook(ByVal vChart As Excel.Chart) As Excel.Workbook
        Dim vParent As Object = vChart.Parent
        While vParent IsNot Nothing AndAlso Not TypeOf vParent Is Excel.Workbook
            vParent = vParent.Parent
        End While
        Return DirectCast(vParent, Excel.Workbook)
    End Function
End Class
