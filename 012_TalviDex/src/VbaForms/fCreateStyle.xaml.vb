' Holds the editing state of a style-creation window along with small helpers: the number format
' property converts between the textbox's local notation and US notation, and the border-style
' combobox selection is read back as text.
Imports EvtaTra.UIControls.VBCompatibleControls

Namespace VbaForms
Partial Public Class fCreateStyle
    Inherits CompatibleWindow

    Public Styles As cStyles
    Public Style As cStyle
    Public NewStyle As cStyle
    Public DefaultCategory As Long
    Const gcBorderNameNone As String = "None"
    Const gcBorderNameSolid As String = "Solid"
    Const gcBorderNameDouble As String = "Double"
    Const gcBorderNameDashed As String = "Dashed"
    Const gcBorderNameDotted As String = "Dotted"
    Const gcBorderNameDashDotDot As String = "Dash-Dot-Dot"
    Const gcHairlineEntry As String = "Hairline"

    'default selection
    Dim FontName As String
    Dim FontBold As Boolean
    Dim FontItalic As Boolean
    Dim FontSize As Long

    Dim lUndoCaptureStyle As cStyle
    Dim lLastValidNumFormat As String
    Dim bSaveAsNew As Boolean
    Dim bInitialized As Boolean

    ''' <summary>
    ''' Callers read and write US notation, while the textbox shows the local form, converted on
    ''' each access.
    ''' </summary>
    Public Property NumberFormatText As String
        Get
            Return mDOM.oDMXLLib.iIntlXL.NumberFormatLocalToUS(QAtxtNumberFormat.Text)
        End Get
        Set(value As String)
            QAtxtNumberFormat.Text = mDOM.oDMXLLib.iIntlXL.NumberFormatUSToLocal(value)
        End Set
    End Property

    Private Sub UpdatePreviewAndSetTrueResponse()
        UpdatePreview()
        mDOM.bRespond = True
    End Sub

    ''' <summary>
    ''' Returns the selected item's text, or Nothing when the combobox or its selection is missing.
    ''' </summary>
    Private Function GetSelectedStyleComboboxItemText() As String
        Dim QAcmbBorderStyleItem
        If QAcmbBorderStyle IsNot Nothing Then QAcmbBorderStyleItem = QAcmbBorderStyle.SelectedItem
        If QAcmbBorderStyleItem IsNot Nothing Then Return QAcmbBorderStyleItem.ToString()
        Return Nothing
    End Function

    ''' <summary>
    ''' True only for Nothing, so an empty string or zero returns False.
    ''' </summary>
    Private Function IsNull(p1) As Boolean
        Return p1 Is Nothing
    End Function

End Class
End Namespace
