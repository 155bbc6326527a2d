' Builds the layout dialog as a child of the given window handle. The designer creates the
' controls, then the caption is set and a first preview is drawn. Only after that are the list and
' button handlers attached.
Imports System.Windows.Controls.Primitives
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Web.UI.WebControls
Imports System.Windows
Imports EvtaTra
Imports EvtaTra.Utilities
Imports EvtaTra.UIControls.VBCompatibleControls


Namespace DMPresLinkPPT
Partial Public Class fPPTLayout

    Private gFromPres As Microsoft.Office.Interop.PowerPoint.Presentation
    Private gToSlides As DMVBLibB.iCollection
    Private gEvents As Boolean

    Public Sub New(parentHWnd As IntPtr)
        MyBase.New(parentHWnd)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Caption = "Conform Slide Layout"
        UpdatePreview()

        ' Handlers are attached after the first UpdatePreview, so that call can't run
        ' QAlstMain_Change or the button handlers.
        AddHandler QAlstMain.SelectionChanged, AddressOf QAlstMain_Change
        AddHandler QAbtnAdvanced.Click, AddressOf QAbtnAdvanced_Click
        AddHandler QAbtnOK.Click, AddressOf QAbtnOK_Click
        AddHandler QAbtnCancel.Click, AddressOf QAbtnCancel_Click
    End Sub

End Class
End Namespace
