Imports System.Windows.Controls.Primitives
Imports EvtaTra
Imports EvtaTra.Sheets.PowerPointClass
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Utilities.StringHelper
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports ST = My.Resources.DMPresLinkPPTStrings

Namespace DMPresLinkPPT
Partial Public Class fEditSlideTags
    Inherits CompatibleWindow

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Takes the owner's native window handle instead of a WPF owner.
    ''' </summary>
    Public Sub New(vOwnerHandler As IntPtr)
        ' VB requires MyBase.New as the first statement, so the handle reaches the base window
        ' before InitializeComponent.
        MyBase.New(vOwnerHandler)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
End Namespace
