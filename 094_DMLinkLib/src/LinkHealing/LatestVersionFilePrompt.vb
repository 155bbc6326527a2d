' Shows the latest-version file dialog modally and packs the user's choices into an immutable
' value object after the dialog closes.
Namespace LinkHealing

	Public Class LatestVersionFilePromptValues

		Public ReadOnly Filename As String
		''' <summary>
		''' The nullable flags carry the view model's checkbox states as read; IsCancelled takes its
		''' value from UserCancelled.
		''' </summary>
		Public ReadOnly DoNotPromptAgain As Boolean?
		Public ReadOnly ApplyToAll As Boolean?
		Public ReadOnly IsCancelled As Boolean?

		Public Sub New(filename As String, doNotPromptAgain As Boolean?, applyToAll As Boolean?, isCancelled As Boolean?)
			Me.Filename = filename
			Me.DoNotPromptAgain = doNotPromptAgain
			Me.ApplyToAll = applyToAll
			Me.IsCancelled = isCancelled
		End Sub

	End Class

	Public Class LatestVersionFilePrompt
		Implements ILatestVersionFilePrompt

		Public Function ShowLatestVersionFilePrompt(path As String, originalFilename As String, latestVersionFile As BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models.LatestVersionFile, Optional forUpdate As Boolean = True) As LatestVersionFilePromptValues Implements ILatestVersionFilePrompt.ShowLatestVersionFilePrompt
			Dim controlView = New PromptLatestVersionView(path, originalFilename, latestVersionFile, forUpdate)
			controlView.ShowDialog()
			Dim viewModel = controlView.ViewModel
			' The selected file replaces the name only when the user chose to update; otherwise
			' originalFilename is returned unchanged.
			Dim newFilename As String = If(viewModel.DoUpdate, viewModel.SelectedFileName, originalFilename)
			Return New LatestVersionFilePromptValues(newFilename, viewModel.IsDontPromptAgainChecked, viewModel.IsRepeatUserAnswerChecked.Value, viewModel.UserCancelled)
		End Function

	End Class

End Namespace
