' Code-behind for the modal SharePoint authentication failure window: it owns its view model,
' hands it a callback that closes the window, exposes the recorded result, and opens clicked
' hyperlinks in the default handler.
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows.Navigation
Imports EvtaTra

Namespace LinkHealing

	<ExcludeFromCodeCoverage>
	Public Partial Class FailedSharePointAuthenticationLinkHealingView

		Private ReadOnly _viewModel As New FailedSharePointAuthenticationLinkHealingViewModel(Sub()
																								Close()
																							End Sub)

		Public ReadOnly Property PromptResult As SharePointAuthenticationFailedLinkHealingPromptResult
			Get
				Return _viewModel.PromptResult
			End Get
		End Property

		Public Sub New()
			MyBase.New()
			Me.DataContext = _viewModel
			InitializeComponent()
		End Sub

		Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
			Try
				Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
				e.Handled = True
			Catch ex As Exception
				' When launching fails, the error is only logged and e.Handled stays False.
				Utilities.Logger.LogError("Error launching hyperlink", ex)
			End Try
		End Sub
	End Class

End Namespace
