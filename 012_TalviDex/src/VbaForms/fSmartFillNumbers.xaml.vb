' Builds the window on mDOM.ExcelHandle through the CompatibleWindow base, loads its XAML, then
' calls InitializeFields.
Imports EvtaTra.UIControls
Imports EvtaTra.UIControls.VBCompatibleControls

Namespace VbaForms
Partial Public Class fSmartFillNumbers
    Inherits CompatibleWindow
    Public Sub New()
        MyBase.New(mDOM.ExcelHandle)
        Call InitializeComponent()
        Call InitializeFields()
    End Sub

End Class
End Namespace
