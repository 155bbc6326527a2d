' A dialog for choosing a chart from a list and setting its dimension option along with the
' negative-number format linking options. Selecting a list item loads that chart's IgnoreDims
' value into the checkbox, so the checkbox always shows the current chart's setting. OK requires a
' selection, hides the chart, writes the checkbox back to the chart and the three radio buttons to
' ChartFormattingOptions, then closes. The caller reads Cancelled after the window closes; OK and
' Cancel are the only shown code that set it.
Imports EvtaTra.UIControls.VBCompatibleControls.UIHelpers.Delegates
Imports EvtaTra.UIControls.VBCompatibleControls

Imports BelreVo.Office.Productivity.Core
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Partial Public Class fChartType
    Inherits CompatibleWindow

    Private gCharts As DMVBLibB.iCollection
    Private gEvents As Boolean
    Public Wkb As Excel.Workbook
    ''' <summary>
    ''' Set False only after OK passes validation, and True by Cancel.
    ''' </summary>
    Public Cancelled As Boolean

    Public Sub New(ByVal parentHWnd As IntPtr)
        MyBase.New(parentHWnd)
        ' This call is required by the designer.
        InitializeComponent()
        '  Add any initialization after the InitializeComponent() call.
        MyBase.Caption = "Chart Format"
    End Sub

    Private Sub QAlstMain_Change() Handles QAlstMain.SelectionChanged
        Dim oChart As DMVBLibB.iChart
        ' A SelectedIndex of -1 means nothing is selected, so the checkbox is reset to unchecked
        ' instead of keeping the previous chart's value.
        If QAlstMain.SelectedIndex = -1 Then
            oChart = Nothing
        Else
            oChart = DirectCast( QAlstMain.Items.GetItemAt( QAlstMain.SelectedIndex ), DMVBLibB.iChart )
        End If
        With QAchkboxCopyDims
            If Not oChart Is Nothing Then
                DirectCast(QAchkboxCopyDims, System.Windows.Controls.CheckBox).IsChecked = oChart.IgnoreDims
            Else
                DirectCast( QAchkboxCopyDims, System.Windows.Controls.CheckBox ).IsChecked = False
            End If
        End With
    End Sub

    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
        Dim oChart As DMVBLibB.iChart

        ' Validation happens before Cancelled is touched, so a rejected OK leaves the dialog open
        ' and Cancelled unchanged.
        If QAlstMain.SelectedIndex = -1 Then
            MsgBox( "Please select a chart or close the dialog box by selecting Cancel." )
            Exit Sub
        Else
            oChart = DirectCast( QAlstMain.Items.GetItemAt( QAlstMain.SelectedIndex ), DMVBLibB.iChart )
        End If
        Cancelled = False
        oChart.Hide()

        ' IsChecked is a nullable Boolean, so CType converts it for the chart property.
        oChart.IgnoreDims = CType( QAchkboxCopyDims, System.Windows.Controls.CheckBox ).IsChecked
        oChart.ReplaceWithValues = ( DirectCast( QAchkboxCopyDims, System.Windows.Controls.CheckBox ).IsChecked = 0 )

        ' These options go to ChartFormattingOptions rather than to the chosen chart.
        ChartFormattingOptions.LinkNegativeFormats =
            CType( QArbtnLinkNF, System.Windows.Controls.RadioButton ).IsChecked
        ChartFormattingOptions.LinkNegativeTopLevelOnly =
            CType( QArbtnNFTopOnlyStd, System.Windows.Controls.RadioButton ).IsChecked
        ChartFormattingOptions.LinkNegativeTopLevelOnlyAsPercent =
            CType( QArbtnNFTopOnlyPercent, System.Windows.Controls.RadioButton ).IsChecked

        Me.Close()
    End Sub

    Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
        Me.Cancelled = True
        Me.Close()
    End Sub

End Class
