Namespace VbaForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fPasteRowColInfo
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleWindow
    
    '''<summary>
    '''QAwndPasteRowColInfo Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents QAwndPasteRowColInfo As Global.TalviDex.VbaForms.fPasteRowColInfo
    
    '''<summary>
    '''LayoutRoot Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents LayoutRoot As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''frmPasteDest Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents frmPasteDest As Global.System.Windows.Controls.GroupBox
    
    '''<summary>
    '''stpVertical_Copy Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents stpVertical_Copy As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''QAchkboxPasteRowInfo Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents QAchkboxPasteRowInfo As Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    '''<summary>
    '''QAchkboxPasteColInfo Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents QAchkboxPasteColInfo As Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    '''<summary>
    '''frmPasteState Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents frmPasteState As Global.System.Windows.Controls.GroupBox
    
    '''<summary>
    '''stpVertical Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents stpVertical As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''QAchkboxPasteSize Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents QAchkboxPasteSize As Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    '''<summary>
    '''QAchkboxPasteHiddenState Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents QAchkboxPasteHiddenState As Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    '''<summary>
    '''QAchkboxPasteGroupedState Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents QAchkboxPasteGroupedState As Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    '''<summary>
    '''QAchkboxDefaults Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents QAchkboxDefaults As Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    '''<summary>
    '''QAchkboxShow Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents QAchkboxShow As Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    '''<summary>
    '''stpHorizontal Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents stpHorizontal As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''QAbtnOK Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents QAbtnOK As Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleButton

    '''<summary>
    '''QAbtnCancel Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents QAbtnCancel As Global.EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
End Class
End Namespace
