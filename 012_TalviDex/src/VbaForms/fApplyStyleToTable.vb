' Window class that holds undo caption text, table and style selection indexes, an apply counter
' and two fixed caption strings.
Namespace VbaForms

    Public Class fApplyStyleToTable
        Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleWindow
        Public UndoCaption As String 'This the variable to hold the Undo Caption
        ''' <summary>
        ''' Dim at class level makes this field Private, like the indexes below.
        ''' </summary>
        Dim bWasTable As Boolean

        Private TableStyleIndex As Long
        Private StyleIndex As Long
        Private StyleCategoryIndex As Long
        Private ApplyCount As Long
        Const dmBlankCellValue As String = "[Blank]"
        Const dmTableStylesCaption As String = "Table styles"

    End Class
End Namespace
