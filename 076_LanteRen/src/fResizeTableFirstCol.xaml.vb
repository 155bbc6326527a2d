' Sets up a dialog that edits the first column width of the first selected Word table, holding
' widths in the spinner as thousandths of an inch.
Imports System.Windows
Imports BelreVo.Office.PresentationLinkBase

Partial Public Class fResizeTableFirstCol

#Region " Class Level Variables "
    Dim gTable As Microsoft.Office.Interop.Word.Table
    Dim bEventsOn As Boolean
#End Region

#Region " Method InitializeFields "

    Private Sub InitializeFields()
        With Me
            .Caption = "Resize Table First Column"
        End With

        bEventsOn = True

        gTable = SafeWordCalls.TryGetFirstSelectedTable(Nothing)

        If Not (gTable Is Nothing) Then
            Dim dFirstColWidthInches As Double = Convert.ToDouble(mWordDLL.FirstColWidthInches(mWordDLL.TableType(gTable, False, False)))
            ' Rounds to two decimals, then scales by 1000, so 1.2345 inches becomes 1230.
            QAspnColWidth.Value = CInt(Math.Round(dFirstColWidthInches, 2) * 1000)
        End If

        ' Runs the change handler once with the starting value, whether or not a table was found.
        Call QAspnColWidth_Change()

        ' The maximum uses the same thousandths scale, converted from points, and is set after the
        ' value.
        QAspnColWidth.Max = CInt(Math.Round(CDbl(mDOM.HostApp.PointsToInches(mWordDLL.ActiveTextColumnWidth(False))), 2) * 1000)

    End Sub
#End Region

#Region " Form Events "

    Public Sub New(ByVal parentHWnd As System.IntPtr)
        MyBase.New(parentHWnd)

        'This call is required by the designer.
        Me.InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Call Me.InitializeFields()

    End Sub

#End Region

End Class
