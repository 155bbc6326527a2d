Option Strict Off
Option Explicit On

Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink


Partial Public Class fUserSettings
    Inherits DMVBLibB.ValidSettingCompatibleWindow
    Implements System.Windows.Markup.IComponentConnector
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents stpHorizontal_Copy35 As System.Windows.Controls.StackPanel
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Label79 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAcmbTabbedBodyFontSize As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Label78 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents stpHorizontal_Copy36 As System.Windows.Controls.StackPanel
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAchkboxTabbedBodyFontBold As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAchkboxTabbedBodyFontItalic As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Label80 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAcmbTabbedBodyRowHeight As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAntabWordTablesUpdate As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents WordTablesUpdate As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents stpHorizontal_Copy37 As System.Windows.Controls.StackPanel
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QArbtnNumFormatAlways As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QArbtnNumFormatNever As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QArbtnNumFormatPrompt As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents Frame28 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents stpVertical_Copy10 As System.Windows.Controls.StackPanel
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAchkboxNumFormatCurrency As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAchkboxNumFormatMultiple As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAchkboxNumFormatPercent As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAchkboxNumFormatDecimal As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAchkboxCaseInsensitive As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAbtnDefaultsWordTables As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAchkboxReinsertTabs_B1 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAbtnHelp As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents stpHorizontal As System.Windows.Controls.StackPanel
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAbtnOK As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents QAbtnCancel As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/LanteRen_NET;component/vba%20forms/fusersettings.xaml", System.UriKind.Relative)
        
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
End Class
