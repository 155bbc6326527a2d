' Holds a read-only snapshot of font settings, including the font names for each script, emphasis,
' spacing, fill and underline. The snapshot can be copied to other chart text.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core

Namespace ChartTool

Partial Public Class FontInfo
    Public ReadOnly Fill As FillInfo
    Public ReadOnly Size As Single
    Public ReadOnly Name As String
    Public ReadOnly NameAscii As String
    Public ReadOnly NameComplexScript As String
    Public ReadOnly NameFarEast As String
    Public ReadOnly Color As Long
    Public ReadOnly Strikethrough As Object
    Public ReadOnly Bold As MsoTriState
    Public ReadOnly Italic As MsoTriState
    Public ReadOnly Caps As MsoTextCaps
    Public ReadOnly Equalize As MsoTriState
    Public ReadOnly Kerning As Single
    Public ReadOnly Spacing As Single
    Public ReadOnly Strike As MsoTextStrike
    Public ReadOnly Superscript As MsoTriState
    Public ReadOnly Subscript As MsoTriState
    Public ReadOnly BaselineOffset As Single
    Public ReadOnly UnderlineColor As ColorFormatInfo
    Public ReadOnly UnderlineStyle As MsoTextUnderlineType

    ''' <summary>
    ''' Treats a fore color RGB of 0 (black) as not valid. Fill must be set before this is called.
    ''' </summary>
    Public Function IsFillFontColorValid() As Boolean
        Return (Me.Fill.ForeColor.RGB <> 0)
    End Function

End Class

End Namespace
