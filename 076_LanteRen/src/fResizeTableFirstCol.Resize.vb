Imports System.Windows

''' <summary>
''' The Resize Table First Column window's controls: the spinner (thousandths of an inch) and the
''' text box show one width, OK gives the selected table's first column that width or fits it to
''' its text (AutoFit).
''' </summary>
Partial Public Class fResizeTableFirstCol

    Private Sub QAspnColWidth_Change()
        bEventsOn = False
        QAtxtColWidth.Text = (QAspnColWidth.Value / 1000).ToString("0.00")
        bEventsOn = True
    End Sub

    ' A spin steps by a hundredth of an inch, the text box's last digit.
    Private Sub QAspnColWidth_SpinUp(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles QAspnColWidth.SpinUp
        QAspnColWidth.Value += 10
        QAspnColWidth_Change()
    End Sub

    Private Sub QAspnColWidth_SpinDown(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles QAspnColWidth.SpinDown
        QAspnColWidth.Value -= 10
        QAspnColWidth_Change()
    End Sub

    Private Sub QAtxtColWidth_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles QAtxtColWidth.TextChanged
        Dim lInches As Double
        If bEventsOn AndAlso Double.TryParse(QAtxtColWidth.Text, lInches) Then QAspnColWidth.Value = CInt(Math.Round(lInches, 2) * 1000)
    End Sub

    Private Sub QAbtnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QAbtnOK.Click
        If Not (gTable Is Nothing) Then mWordDLL.ResizeFirstColumn(gTable, QAspnColWidth.Value / 1000, QArbtnAutoFit.Value)
        Close()
    End Sub

    Private Sub QAbtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QAbtnCancel.Click
        Close()
    End Sub

End Class
