''' <summary>
''' Holds four settings: Boolean flags for blank rows and columns, and row counts for the top and
''' bottom.
''' </summary>
Friend Class cSkipRule

    Public StetBlankRows As Boolean
    Public StetBlankCols As Boolean
    Public StetRowsAtTop As Integer
    Public StetRowsAtBottom As Integer

    Private Sub Class_Initialize_Renamed()

    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
