Imports VB = Microsoft.VisualBasic
Friend Class cWordRow
    ' the individual row in the Word table
    Public DMCells As cWordCells
    Public DMRowIdx As Integer
    Public Row As Microsoft.Office.Interop.Word.Row
    ''' <summary>
    ''' The constructor does nothing, so DMCells, Row and XLRow are Nothing and DidSplits is False
    ''' until a caller sets them.
    ''' </summary>
    Public XLRow As cXLRow
    Public BorderVar As Object   ' just a variant to toggle row borders

    Public DidSplits As Boolean      ' True if we've already split cells to add another "row"



    ' many items are copied and modified from the PowerPoint Link's cPresTable
    ' and cPresRows classes
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Initialize_Renamed()

    End Sub
End Class
