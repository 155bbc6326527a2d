' Wraps a VB Collection of cells that the constructor creates, so gCollection exists as soon as
' New returns.
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports XL = Microsoft.Office.Interop.Excel
Friend Class cXLCells
    Dim gCollection As Collection

    Private Sub Class_Initialize_Renamed()
        gCollection = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
