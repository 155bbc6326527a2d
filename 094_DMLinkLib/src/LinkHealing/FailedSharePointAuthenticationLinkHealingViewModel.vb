' Holds the state and commands behind the SharePoint authentication failure prompt. The result
' starts as Cancel, so closing the window without pressing a button yields Cancel. Each command
' replaces the result and then runs the close callback, so the window's PromptResult is final once
' ShowDialog returns. The do-not-show-again option list and the result types it builds sit
' alongside it.
Imports BelreVo.Utilities.Atlas
Imports System.ComponentModel
Imports System.Windows.Input

Namespace LinkHealing

	Public Class FailedSharePointAuthenticationLinkHealingViewModel
		Inherits ViewModelBase

		Private ReadOnly _onClose As Action
		Private _selectedDoNotShowMessageAgainOption As TimeSpanDisplayText
		Private _doNotShowMessageAgain As Boolean
		Private _promptResult As New SharePointAuthenticationFailedLinkHealingPromptResult(ResultType:=SharePointAuthenticationCancelledLinkHealingResultType.Cancel, DoNotShowPromptAgain:=False, DoNotShowPromptAgainDuration:=Nothing)


		Public Sub New(onClose As Action)
			Me._onClose = onClose
			' Preselects the first option, 24 hours; the options property initializer has already
			' run by the time the constructor body executes.
			_selectedDoNotShowMessageAgainOption = DoNotShowMessageAgainOptions.First
		End Sub

		Public Property PromptResult As SharePointAuthenticationFailedLinkHealingPromptResult
			Get
				Return _promptResult
			End Get
			Private Set
				' Because the setter is private, only the two commands change the result, and no
				' change notification is raised for it.
				_promptResult = Value
			End Set
		End Property
		Public Property DoNotShowMessageAgain As Boolean
			Get
				Return _doNotShowMessageAgain
			End Get
			Set(value As Boolean)
				_doNotShowMessageAgain = value
				OnPropertyChanged
			End Set
		End Property

		Public Property DoNotShowMessageAgainOptions As IReadOnlyList(Of TimeSpanDisplayText) =
			New List(Of TimeSpanDisplayText)({
				New TimeSpanDisplayText(TimeSpan.FromHours(24), "24 hours"),
				New TimeSpanDisplayText(TimeSpan.FromDays(7), "7 days")
			})
		Public Property SelectedDoNotShowMessageAgainOption As TimeSpanDisplayText
			Get
				Return _selectedDoNotShowMessageAgainOption
			End Get
			Set(value As TimeSpanDisplayText)
				_selectedDoNotShowMessageAgainOption = value
				OnPropertyChanged
			End Set
		End Property

		Public ReadOnly Property ContinueCommand As ICommand =
				New RelayCommand(
					Sub()
						Dim doNotShowPromptAgainDuration As TimeSpan? = SelectedDoNotShowMessageAgainOption.TimeSpan
						' The duration is kept only when the checkbox is set: checked with 7 days
						' selected gives (ContinueWithoutSharePointLinkHealing, True, 7 days), and
						' unchecked gives (ContinueWithoutSharePointLinkHealing, False, Nothing).
						PromptResult =
							New SharePointAuthenticationFailedLinkHealingPromptResult(
								SharePointAuthenticationCancelledLinkHealingResultType.ContinueWithoutSharePointLinkHealing,
								DoNotShowMessageAgain,
								If(DoNotShowMessageAgain, doNotShowPromptAgainDuration, Nothing))
						' The close callback runs after the result is assigned, so the closing
						' window already holds the final answer.
						_onClose.Invoke()
					End Sub)

		Public ReadOnly Property CancelCommand As ICommand =
				New RelayCommand(
					Sub()
						' Cancel discards the checkbox state and the selected duration.
						PromptResult =
							New SharePointAuthenticationFailedLinkHealingPromptResult(
								SharePointAuthenticationCancelledLinkHealingResultType.Cancel, False, Nothing)
						_onClose.Invoke()
					End Sub)

	End Class

	Public Class SharePointAuthenticationFailedLinkHealingPromptResult
		Public Property ResultType As SharePointAuthenticationCancelledLinkHealingResultType
		Public Property DoNotShowPromptAgain As Boolean
		''' <summary>
		''' Nothing unless the user continued and asked not to see the prompt again.
		''' </summary>
		Public Property DoNotShowPromptAgainDuration As TimeSpan?

		Public Sub New(resultType As SharePointAuthenticationCancelledLinkHealingResultType, doNotShowPromptAgain As Boolean, doNotShowPromptAgainDuration As TimeSpan?)
			Me.ResultType = resultType
			Me.DoNotShowPromptAgainDuration = doNotShowPromptAgainDuration
			Me.DoNotShowPromptAgain = doNotShowPromptAgain
		End Sub
	End Class

	Public Class TimeSpanDisplayText
		Public Property TimeSpan As TimeSpan
		Public Property DisplayText As String

		Public Sub New(timeSpan As TimeSpan, displayText As String)
			Me.TimeSpan = timeSpan
			Me.DisplayText = displayText
		End Sub
	End Class

End Namespace
