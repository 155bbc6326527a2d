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
End Class
End Namespace
