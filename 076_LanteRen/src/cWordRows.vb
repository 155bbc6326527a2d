' Wraps a VB Collection that the constructor creates through Class_Initialize_Renamed, so
' gCollection is set before New returns.
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports WD = Microsoft.Office.Interop.Word
Imports EvtaTra.Utilities
Friend Class cWordRows
    Dim gCollection As Collection

    Private Sub Class_Initialize_Renamed()
        gCollection = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

End Class
