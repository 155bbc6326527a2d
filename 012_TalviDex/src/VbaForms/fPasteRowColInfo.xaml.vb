Imports System.Windows
Imports System.Windows.Controls

Namespace VbaForms
Partial Public Class fPasteRowColInfo
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleWindow
    ''' <summary>
    ''' The window is built on mDOM.ExcelHandle rather than a caller-supplied handle.
    ''' </summary>
    Public Sub New()
        MyBase.New(mDOM.ExcelHandle)
        
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        InitializeFields()
    End Sub

End Class
End Namespace
