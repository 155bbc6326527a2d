<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Replicate
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleWindow
    Implements System.Windows.Markup.IComponentConnector
    
    Friend WithEvents QAwndReplicateModule As DMModelingToolPack.Replicate
    
    Friend WithEvents lblNumCopies As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    
    Friend WithEvents QAcmbCopies As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    
    Friend WithEvents QArbtnSeparateSheets As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    Friend WithEvents lblSheet As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    
    Friend WithEvents QAcmbBaseName As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    
    Friend WithEvents QArbtnAbove As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    Friend WithEvents QArbtnBelow As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    
    Friend WithEvents lblSpacerRows As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    
    Friend WithEvents QAcmbSpacerRows As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    
    Friend WithEvents QAchkboxSum As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    Friend WithEvents QAchkboxUnusedDrivers As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    
    Friend WithEvents lblRows As EvtaTra.UIControls.VBCompatibleControls.CompatibleTextBlock
    
    Friend WithEvents QAlstRows As EvtaTra.UIControls.VBCompatibleControls.CompatibleListBox
    
    Friend WithEvents QAbtnOK As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    
    Friend WithEvents QAbtnCancel As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    
    Private _contentLoaded As Boolean
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/DMModelingToolPack_NET;component/replicate.xaml", System.UriKind.Relative)
        
        #If DEBUG
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        #Else
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        #End If
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.QAwndReplicateModule = CType(target,DMModelingToolPack.Replicate)
            Return
        End If
        If (connectionId = 2) Then
            Me.lblNumCopies = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel)
            Return
        End If
        If (connectionId = 3) Then
            Me.QAcmbCopies = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox)
            Return
        End If
        If (connectionId = 4) Then
            Me.QArbtnSeparateSheets = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton)
            Return
        End If
        If (connectionId = 5) Then
            Me.lblSheet = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel)
            Return
        End If
        If (connectionId = 6) Then
            Me.QAcmbBaseName = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox)
            Return
        End If
        If (connectionId = 7) Then
            Me.QArbtnAbove = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton)
            Return
        End If
        If (connectionId = 8) Then
            Me.QArbtnBelow = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton)
            Return
        End If
        If (connectionId = 9) Then
            Me.lblSpacerRows = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel)
            Return
        End If
        If (connectionId = 10) Then
            Me.QAcmbSpacerRows = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox)
            Return
        End If
        If (connectionId = 11) Then
            Me.QAchkboxSum = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox)
            Return
        End If
        If (connectionId = 12) Then
            Me.QAchkboxUnusedDrivers = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox)
            Return
        End If
        If (connectionId = 13) Then
            Me.lblRows = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleTextBlock)
            Return
        End If
        If (connectionId = 14) Then
            Me.QAlstRows = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleListBox)
            Return
        End If
        If (connectionId = 15) Then
            Me.QAbtnOK = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleButton)
            Return
        End If
        If (connectionId = 16) Then
            Me.QAbtnCancel = CType(target,EvtaTra.UIControls.VBCompatibleControls.CompatibleButton)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
