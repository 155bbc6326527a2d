' Holds data for one cell: value, grid indexes, merge and wrap flags, and formatted text.
Imports VB = Microsoft.VisualBasic

Friend Class cXLCell
    ' individual cells in a cXLRow
    Dim gText As String
    Public Value As Object
    Public DMRowIdx As Integer
    Public DMColIdx As Integer
    Public MergedOut As Boolean
    Public WrapText As Boolean
    Public FormattedText As String

End Class
