Imports DMVBLibB
Imports EvtaTra.UIControls

Partial Public Class fWordVerifyBmk
    Inherits VBCompatibleControls.CompatibleWindow

    Dim gLinkObjects As iCollection
    Public Cancelled As Boolean

    Private gOrigShowBmks As Boolean
    Private gEvents As Boolean
    Public Sub New(ByVal vOwnerHandle As IntPtr, ByVal vLinkObjects As iCollection, Optional vForceUnlinkIfUnchecked As Boolean = False)
        MyBase.New(vOwnerHandle)

        ' This call is required by the designer.
        InitializeComponent()

        ' Must run after InitializeComponent, since the controls named in the XAML, such as
        ' QAlstMain, exist only once that call has run.
        Init(vLinkObjects, vForceUnlinkIfUnchecked)

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
