Imports EvtaTra
Imports EvtaTra.clsFormat
Imports EvtaTra.clsGlobals
Imports EvtaTra.UIControls.VBCompatibleControls
Imports DMVBLibB_NET.DMVBColor

Namespace VbaForms
Partial Public MustInherit Class fSmartFmlaSpacing

    Inherits CompatibleWindow

    Protected MustOverride ReadOnly Property FormCaption As String
    Protected MustOverride ReadOnly Property LabelCaption As String
    Protected MustOverride ReadOnly Property FormulaSpacing As String
    Protected MustOverride ReadOnly Property ReferenceSpacing As String
    Protected MustOverride ReadOnly Property CheckBoxCaption As String
    Protected MustOverride ReadOnly Property HelpContextId As Integer

    Protected MustOverride Sub SetFormulaAndReferenceFields()
    Protected MustOverride Sub SetFormulaSpacingCheckBox()

    Public Sub New()
        ' Excel's window handle becomes the owner, which the CenterOwner startup location in the
        ' XAML needs to center this dialog over Excel.
        MyBase.New(mDOM.ExcelHandle)

        ' This call is required by the designer.
        InitializeComponent()
        ' Must run after InitializeComponent, because the named controls only exist once it has
        ' run.
        InitializeFields()

    End Sub

End Class
End Namespace
