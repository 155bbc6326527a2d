' Holds a read-only snapshot of fill settings. It also resets an axis to match the chart style
' while keeping the axis's own line and tick-label font.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports EvtaTra.Utilities

Namespace ChartTool

Partial Public Class FillInfo
    Public ReadOnly ForeColor As ColorFormatInfo
    Public ReadOnly BackColor As ColorFormatInfo
    Public ReadOnly GradientStops As GradientStopsInfo
    Public ReadOnly Visible As MsoTriState
    Public ReadOnly Type As MsoFillType
    Public ReadOnly Pattern As MsoPatternType
    Public ReadOnly GradientColorType As MsoGradientColorType
    Public ReadOnly PresetGradientType As MsoPresetGradientType
    Public ReadOnly GradientStyle As MsoGradientStyle
    Public ReadOnly GradientVariant As Long
    Public ReadOnly GradientAngle As Single

    Public Sub ResetAxisFormatting(ByVal vAxis As Excel.Axis)
        Try
            ' Line and font are captured before the reset so they can be put back afterwards.
            Dim tLineInfo As New LineInfo(vAxis)
            Dim tFontInfo As New FontInfo(vAxis.TickLabels.Font, Nothing)
            vAxis.Select()

            ' The ribbon command acts on the selection. RunTask restores the original selection
            ' because of this flag.
            ChartTool.ChartResult.HaveChangedSelection = True

            mDOM.HostApp.CommandBars.ExecuteMso("ChartResetToMatchStyle")
            tLineInfo.PasteInto(vAxis)
            tFontInfo.PasteInto(vAxis.TickLabels.Font)

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the calling paste step continues.
            Logger.LogError(ex)
        End Try
    End Sub

End Class

End Namespace
