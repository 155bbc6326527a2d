' Code-behind for a window shown when settings are unavailable, owned by a native parent window
' handle and bound to itself as its own data context.
Imports EvtaTra.Utilities
Imports EvtaTra.UIControls.VBCompatibleControls
Imports System.Windows.Navigation
Imports System.Windows.Documents

Public Class fSettingsNotAvailable
    Inherits CompatibleWindow

    Private Sub New()
    End Sub

    Public Sub New(parentWindowHandle As IntPtr)
        MyBase.New(parentWindowHandle)
        Me.InitializeComponent()
        DataContext = Me
    End Sub

    Private Sub Hyperlink_RequestNavigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
        Try
            ' Opens the link target with the system's default handler; on failure the error is
            ' logged and the event stays unhandled.
            System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri))
            e.Handled = True
        Catch ex As Exception
            Logger.LogError("Error launching hyperlink", ex)
        End Try
    End Sub

End Class
