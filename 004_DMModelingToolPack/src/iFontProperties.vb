''' <summary>
''' Plain holder of a form's font settings: a registry string, default bold and italic, a private
''' name, style and size, and their registry value names.
''' </summary>
Public Class iFontProperties
    Public FormName As String
    Public RegString As String
    Public DefBold As Boolean
    Public DefItalic As Boolean
    Private gName As String
    Private gBold As Boolean
    Private gItalic As Boolean
    Private gSize As Integer
    Private Const dmRegName As String = "Name"
    Private Const dmRegBold As String = "Bold"
    Private Const dmRegItalic As String = "Italic"
    Private Const dmRegSize As String = "Size"
End Class
