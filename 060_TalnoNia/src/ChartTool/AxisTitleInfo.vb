Option Strict On
Option Explicit On

Imports Microsoft.Office.Core

Namespace ChartTool
    ''' <summary>
    ''' Formatting taken from one axis title so it can be applied to other charts.
    ''' </summary>
    Partial Public Class AxisTitleInfo
        Public ReadOnly Fill As FillInfo
        Public ReadOnly Font As FontInfo
        Public ReadOnly Line As LineInfo
        ''' <summary>
        ''' Callers must convert this explicitly before use, since Option Strict On allows no
        ''' implicit conversion from Object.
        ''' </summary>
        Public ReadOnly Orientation As Object 'XlOrientation - Removed type to be able to work w/multiple applications
    End Class 'AxisTitleInfo

End Namespace
