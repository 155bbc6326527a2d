' Holds one row's cells and index, linked to its cWordRow; blank status uses a three-state
' yes/no/null value.
Imports VB = Microsoft.VisualBasic

Friend Class cXLRow
    Public DMCells As cXLCells
    Public DMRowIdx As Integer
    Public WordRow As cWordRow
    Dim gFinalizedGrid As Boolean
    Dim gIsBlank As mConst.dmYesNoNull    't if every cell is empty

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Initialize_Renamed()

    End Sub
End Class
