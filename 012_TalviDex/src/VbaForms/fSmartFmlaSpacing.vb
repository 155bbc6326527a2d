' Base dialog for choosing formula and reference spacing, with each subclass supplying captions,
' stored spacings and the save steps. The constructor builds the controls and then fills them from
' those overrides; OK saves through the subclass before closing with a true result.
Imports EvtaTra
Imports EvtaTra.clsFormat
Imports EvtaTra.clsGlobals
Imports EvtaTra.UIControls.VBCompatibleControls
Imports DMVBLibB.DMVBColor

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
        MyBase.New(mDOM.ExcelHandle)

        ' This call is required by the designer.
        InitializeComponent()
        ' Must come after InitializeComponent, because InitializeFields writes to the designer's
        ' controls.
        InitializeFields()

    End Sub

    ''' <summary>
    ''' Fills the dialog from the subclass: its captions and the stored spacings (1 is the first item
    ''' of each list).
    ''' </summary>
    Private Sub InitializeFields()
        Title = FormCaption
        Label2.Caption = LabelCaption
        QAchkboxShow.Caption = CheckBoxCaption
        ' Val reads the leading number, so "3" selects index 2; text with no number gives 0, and
        ' Math.Max turns the resulting -1 into index 0.
        QAcmbFormulaSpacing.ListIndex = Math.Max(CInt(Val(FormulaSpacing)) - 1, 0)
        QAcmbReferenceSpacing.ListIndex = Math.Max(CInt(Val(ReferenceSpacing)) - 1, 0)
    End Sub

    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
        SetFormulaAndReferenceFields()
        SetFormulaSpacingCheckBox()
        ' Set last, so the dialog closes only after both save routines have run.
        DialogResult = True
    End Sub

    Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
        DialogResult = False
    End Sub

End Class
End Namespace
