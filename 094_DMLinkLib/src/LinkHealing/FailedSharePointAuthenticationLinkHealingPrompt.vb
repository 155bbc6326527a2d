' Shows the SharePoint authentication failure window modally and, once it closes, returns the
' result its view model recorded, which defaults to Cancel.
Imports System.Diagnostics.CodeAnalysis

Namespace LinkHealing

	<ExcludeFromCodeCoverage>
	Public Class FailedSharePointAuthenticationLinkHealingPrompt
		Implements IFailedSharePointAuthenticationLinkHealingPrompt

		Public Function Show() As SharePointAuthenticationFailedLinkHealingPromptResult Implements IFailedSharePointAuthenticationLinkHealingPrompt.Show
			Dim view = New FailedSharePointAuthenticationLinkHealingView
			view.ShowDialog()
			Return view.PromptResult
		End Function

	End Class

End Namespace
