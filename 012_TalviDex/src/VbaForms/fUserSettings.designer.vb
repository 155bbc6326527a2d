Imports EvtaTra.UIControls

Namespace VbaForms
Partial Class fUserSettings
    Inherits DMVBLibB.ValidSettingCompatibleWindow
    
    Friend WithEvents QArbtnZoom10 As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    Friend WithEvents QArbtnZoom15 As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    Friend WithEvents QArbtnZoom20 As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    Friend WithEvents QArbtnZoom25 As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    Friend WithEvents Frame2 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    
    Friend WithEvents stpHorizontal_Copy33 As System.Windows.Controls.StackPanel
    
    Friend WithEvents QAbtnImportPreferences As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    
    Friend WithEvents QAbtnRestorePreferences As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    
    Friend WithEvents QAbtnExportPreferences As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    
    Friend WithEvents stpVertical_Copy24 As System.Windows.Controls.StackPanel
    
    Friend WithEvents QAchkboxDisableF1 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    Friend WithEvents QAbtnAccessLevel As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    
    Friend WithEvents stpHorizontal_Copy34 As System.Windows.Controls.StackPanel
    
    Friend WithEvents QAchkboxWarnXLB As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    Friend WithEvents QAtxtXLBLimit As EvtaTra.UIControls.VBCompatibleControls.CompatibleTextBox
    
    Friend WithEvents lblEnd As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    
    Friend WithEvents lblText As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    
    Friend WithEvents QAtabSmartCopy As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    
    Friend WithEvents fmCopy As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    
    Friend WithEvents stpVertical_Copy As System.Windows.Controls.StackPanel
    
    Friend WithEvents QArbtnContiguousRight As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    Friend WithEvents QArbtnIntervalsRight As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    Friend WithEvents QArbtnAllRight As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    Friend WithEvents QArbtnAllIntervalsRight As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    Friend WithEvents stpHorizontal_Copy As System.Windows.Controls.StackPanel
    
    Friend WithEvents lblXRight As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    
    Friend WithEvents QAtxtIntervalRight As EvtaTra.UIControls.VBCompatibleControls.CompatibleTextBox
    
    Friend WithEvents QAspnValueRight As EvtaTra.UIControls.VBCompatibleControls.CompatibleSpinner
    
    Friend WithEvents fmSettings As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    
    Friend WithEvents stpVertical_Copy1 As System.Windows.Controls.StackPanel
    
    Friend WithEvents QAchkboxFormulasRight As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    Friend WithEvents stpHorizontal_Copy1 As System.Windows.Controls.StackPanel
    
    Friend WithEvents QAchkboxValuesRight As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    Friend WithEvents QAcmbOpsRight As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    
    Friend WithEvents QAtxtValueRight As EvtaTra.UIControls.VBCompatibleControls.CompatibleTextBox
    
    Friend WithEvents QAchkboxSkipTextRight As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    Friend WithEvents QAchkboxFormatRight As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
End Class
End Namespace
