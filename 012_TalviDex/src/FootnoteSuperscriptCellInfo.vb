''' <summary>
''' Scan state that the footnote search helpers share and change: the text, its length, a cursor
''' position, a trailing colon or semicolon flag and bracket flags.
''' </summary>
Public Class FootnoteSuperscriptCellInfo
    Public strData As String
    Public roundedBracket As Boolean
    Public squareBracket As Boolean
    Public colon As Boolean
    Public insideBrackets As Boolean
    Public position As Integer
    Public length As Integer
End Class
