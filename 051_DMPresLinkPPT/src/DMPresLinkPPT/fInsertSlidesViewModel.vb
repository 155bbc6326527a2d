' View model for a slide-insert view that holds a file-browsing view model and, when launched,
' asks the template updates prompt service to prompt. OnLaunchCommand runs OnLaunch, which logs
' any exception instead of letting it reach the command's caller.
Imports System.Windows.Input
Imports DMLinkLib.BrowseFiles
Imports EvtaTra.Utilities
Imports DMUtilities

Namespace DMPresLinkPPT

Public Class fInsertSlidesViewModel
    Implements IDisposable

    Private ReadOnly _templateUpdatesPromptService As ITemplateUpdatesPromptService
    Private _browseFilesViewModel As BrowseFilesViewModel
    Public Property BrowseFilesViewModel As BrowseFilesViewModel
        Get
            Return _browseFilesViewModel
        End Get
        Private Set(value As BrowseFilesViewModel)
            ' Assigning the same instance again changes nothing.
            If _browseFilesViewModel IsNot value Then
                _browseFilesViewModel = value
            End If
        End Set
    End Property

    Public Sub New(
                  templateUpdatesPromptService As ITemplateUpdatesPromptService,
                  browseFilesViewModel As BrowseFilesViewModel)
        _templateUpdatesPromptService = templateUpdatesPromptService
        Me.BrowseFilesViewModel = browseFilesViewModel
    End Sub

    ''' <summary>
    ''' Because this is a field initializer, the command exists before the constructor body runs.
    ''' </summary>
    Private _OnLaunchCommand As ICommand = New RelayCommand(AddressOf OnLaunch, Nothing)
	Public ReadOnly Property OnLaunchCommand As ICommand
		Get
			Return _OnLaunchCommand
		End Get
	End Property

	Private Sub OnLaunch()
		Try
			_templateUpdatesPromptService.PromptForTemplateUpdates(True)
		Catch ex As Exception
			Logger.LogError(ex)
		End Try
	End Sub

	''' <summary>
	''' Disposes the browse view model passed to the constructor, so that instance stops being
	''' usable by anyone else who holds it.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		_browseFilesViewModel.Dispose()
		GC.SuppressFinalize(Me)
	End Sub

End Class

End Namespace
