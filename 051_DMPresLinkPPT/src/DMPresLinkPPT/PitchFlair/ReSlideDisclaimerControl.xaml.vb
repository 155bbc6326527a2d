' Disclaimer popup content whose close button is wired through a command and whose hyperlinks open
' in the system's default handler.
Imports System.Diagnostics.CodeAnalysis
Imports EvtaTra.Utilities
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports DMUtilities
Imports Logger = EvtaTra.Utilities.Logger

Namespace DMPresLinkPPT.PitchFlair
    <ExcludeFromCodeCoverage>
    Public Class ReSlideDisclaimerControl
        Private ReadOnly Property _closeButtonClickCallback As Action

        Public ReadOnly Property ClosePopupCommand As ICommand

        Public Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' The parameterless constructor runs first, so the XAML is loaded before the null check.
        ''' DataContext is set to the control itself so that bindings in the markup can reach
        ''' ClosePopupCommand.
        ''' </summary>
        Public Sub New(CloseButtonClickCallback As Action)
            Me.New()

            If CloseButtonClickCallback Is Nothing Then
                Throw New ArgumentNullException("CloseButtonClickCallback", "CloseButtonClickCallback cannot be null.")
            End If

            Me.DataContext = Me

            Me._ClosePopupCommand = New RelayCommand(CloseButtonClickCallback, Nothing)
        End Sub

        ' Event handler for the hyperlink navigation.
        Private Sub Hyperlink_RequestNavigate(ByVal sender As Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
            Try
                ' UseShellExecute lets the shell open the URI with its registered handler. On
                ' failure the error is only logged, and e.Handled stays False.
                Dim processStartInfo As ProcessStartInfo = New ProcessStartInfo(e.Uri.AbsoluteUri)
                processStartInfo.UseShellExecute = True
                Process.Start(processStartInfo)
                e.Handled = True
            Catch ex As Exception
                Logger.LogError($"Error navigating to {NameOf(ReSlideDisclaimerControl)} hyperlink: {ex.Message}")
            End Try
        End Sub
    End Class
End Namespace
