' Pairs a row collection with a cWordTable; construction runs an empty initializer.
Imports VB = Microsoft.VisualBasic
Friend Class cXLTable
    Public DMRows As cXLRows
    Public WordTable As cWordTable
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Initialize_Renamed()
    End Sub
End Class
