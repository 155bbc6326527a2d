' Wraps a VB Collection of rows, created during construction through Class_Initialize_Renamed so
' it exists before first use.
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports BrataRex
Imports EvtaTra.Utilities
Imports XL = Microsoft.Office.Interop.Excel
Friend Class cXLRows
    Dim gCollection As Collection

    Private Sub Class_Initialize_Renamed()
        gCollection = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

End Class
