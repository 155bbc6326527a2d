' A dialog for choosing a chart to insert and the data source to build it from. OK requires a list
' selection, then records whether sample data was chosen and the text of the chosen data-type
' entry in public fields before closing and hiding the chart. Cancel only sets Cancelled and
' closes. The caller reads these public fields after the window closes.
Imports EvtaTra.UIControls.VBCompatibleControls.UIHelpers.Delegates
Imports EvtaTra.UIControls.VBCompatibleControls

Imports BelreVo.Office.Productivity.Core
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Partial Public Class fInsChart
    Inherits CompatibleWindow

    Private gCharts As DMVBLibB.iCollection
    Private gEvents As Boolean
    Const UseSampleDataStr As String = "Sample data"
    Public GalleryWkb As Excel.Workbook
    Public UseSampleData As Boolean
    Public RangeAddrToUse As String
    Public Cancelled As Boolean

    Public Sub New(ByVal parentHWnd As IntPtr)
        MyBase.New(parentHWnd)
        ' This call is required by the designer.
        InitializeComponent()
        '  Add any initialization after the InitializeComponent() call.
        MyBase.Caption = "Insert Chart"
    End Sub

    Private Sub QAlstMain_Change() Handles QAlstMain.SelectionChanged

        Dim oChart As DMVBLibB.iChart

        ' Looks up the selected chart the same way OK does; -1 gives Nothing.
        If QAlstMain.SelectedIndex = -1 Then
            oChart = Nothing
        Else
            oChart = DirectCast( QAlstMain.Items.GetItemAt( QAlstMain.SelectedIndex ), DMVBLibB.iChart)
        End If

    End Sub

    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click

        Dim oChart As DMVBLibB.iChart

        If QAlstMain.SelectedIndex = -1 Then
            MsgBox("Please select a chart or close the dialog box by selecting Cancel.")
            Exit Sub
        Else
            oChart = DirectCast( QAlstMain.Items.GetItemAt( QAlstMain.SelectedIndex ), DMVBLibB.iChart)
        End If

        Cancelled = False

        ' Index 0 is the sample-data entry. RangeAddrToUse is filled even then, so callers should
        ' check UseSampleData first.
        UseSampleData = ( QAcmbDataType.SelectedIndex = 0 )
        ' Requires a selected item that is a ContentControl, for example a ComboBoxItem; its
        ' content text becomes the address.
        RangeAddrToUse = CType(QAcmbDataType.SelectedItem, System.Windows.Controls.ContentControl).Content.ToString


        Me.Close()

        oChart.Hide()

    End Sub

    Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
        Me.Cancelled = True
        Me.Close()
    End Sub
End Class
