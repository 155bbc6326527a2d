' Shows the ReSlide disclaimer as a modal, borderless dialog centred on the Office window, either
' unconditionally or only while the user's ShowDisclaimerOnOpen setting is on.
Imports BelreVo.Utilities.Office
Imports System.Windows
Imports System.Windows.Interop
Imports System.Diagnostics.CodeAnalysis

Namespace DMPresLinkPPT.PitchFlair.Services
    Public Class ReSlideDisclaimer
        <ExcludeFromCodeCoverage>
        Public Shared Sub ShowAbsolutely()

            Dim dialog As New OfficeModalDialog(DMUtilities.Globals.OfficeApplication) With {
                .WindowStyle = WindowStyle.None,
                .AllowsTransparency = True,
                .BorderThickness = New Thickness(0),
                .ResizeMode = ResizeMode.NoResize
            }
            ' Setting the owner to the Office window handle is what lets CenterOwner centre the
            ' dialog over that window.
            Dim interopHelper = New WindowInteropHelper(dialog) With {
                    .Owner = DMUtilities.Globals.OfficeApplication.Hwnd
                    }

            dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner

            ' The control's close command runs this lambda, which closes the dialog it captured.
            Dim closeButtonClickCallback As Action = Sub() dialog.Close()
            Dim disclaimerControl As New ReSlideDisclaimerControl(closeButtonClickCallback)

            dialog.Content = disclaimerControl
            dialog.SizeToContent = SizeToContent.WidthAndHeight
            dialog.ShowModalDialog()
        End Sub

        <ExcludeFromCodeCoverage>
        Public Shared Sub ShowAndUseSettingsLogic()
            Dim settings As New PitchFlairSettings
            If settings.ShowDisclaimerOnOpen Then
                ShowAbsolutely()

                ' Turning the flag off once the dialog has been shown makes later calls skip it.
                settings.DisableDisclaimerOnOpen()
            End If
        End Sub
    End Class
End Namespace
