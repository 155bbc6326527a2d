''' <summary>
''' Plain record of one lookup-table case's label, text, checkbox flag and cell reference.
''' </summary>
Public Class iLookupTableCase
    Public Label As String
    Public Textbox As String
    Public Checkbox As Boolean
    Public RefEdit As String
End Class
