' Creates a window owned by a native handle, then loads its XAML layout.
Imports EvtaTra.UIControls.VBCompatibleControls

Partial Public Class fExhibitSettings

    Inherits CompatibleWindow


    Public Sub New(ByVal vOwnerHandler As IntPtr)
        MyBase.New(vOwnerHandler)
        InitializeComponent()
        ' Runs after InitializeComponent, so the XAML-declared controls already exist.
        Call Init()
    End Sub

End Class
