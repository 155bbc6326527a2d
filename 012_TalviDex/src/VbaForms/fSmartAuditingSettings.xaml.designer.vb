Namespace VbaForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fSmartAuditingSettings
    
    '''<summary>
    '''QAchkboxHighlightSelectedPrecedentDependent Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents QAchkboxHighlightSelectedPrecedentDependent As Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    '''<summary>
    '''QAchkboxAlwaysUnhideHidden Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents QAchkboxAlwaysUnhideHidden As Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    '''<summary>
    '''QAchkboxAlwaysRehideUnhidden Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents QAchkboxAlwaysRehideUnhidden As Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox

    '''<summary>
    '''InitializeComponent: the three settings' check boxes, one under the other.
    '''</summary>
    Public Sub InitializeComponent()
        Dim layoutRoot As New System.Windows.Controls.StackPanel With {.Margin = New System.Windows.Thickness(10)}
        Me.QAchkboxHighlightSelectedPrecedentDependent = New Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox With {.Name = "QAchkboxHighlightSelectedPrecedentDependent", .Content = "Highlight the selected precedent or dependent"}
        Me.QAchkboxAlwaysUnhideHidden = New Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox With {.Name = "QAchkboxAlwaysUnhideHidden", .Content = "Always unhide hidden rows, columns and sheets"}
        Me.QAchkboxAlwaysRehideUnhidden = New Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox With {.Name = "QAchkboxAlwaysRehideUnhidden", .Content = "Always rehide what was unhidden"}
        layoutRoot.Children.Add(Me.QAchkboxHighlightSelectedPrecedentDependent)
        layoutRoot.Children.Add(Me.QAchkboxAlwaysUnhideHidden)
        layoutRoot.Children.Add(Me.QAchkboxAlwaysRehideUnhidden)
        Me.Content = layoutRoot
    End Sub
End Class
End Namespace
