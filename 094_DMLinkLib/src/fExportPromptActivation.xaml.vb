Imports System.Windows.Controls
Imports EvtaTra.UIControls.VBCompatibleControls
Partial Public Class fExportPromptActivation
    Inherits CompatibleWindow

    Public bYes As Boolean


    Public Sub New(ByVal vParentHandle As System.IntPtr)
        ' The parent handle reaches the base window before the XAML loads.
        MyBase.New(vParentHandle)
        Me.InitializeComponent()
    End Sub


End Class
