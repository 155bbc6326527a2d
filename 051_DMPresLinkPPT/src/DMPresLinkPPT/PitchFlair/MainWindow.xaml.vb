' Code-behind for a custom-chrome window whose owner is the host application's window handle and
' whose data context is a view model. The view model controls the window through events: one
' closes the window and another closes the welcome popup. Closing the window saves the view
' model's settings. The window's position is tracked under a key built from the product and the
' form name.
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Navigation
Imports BrataRex
Imports EvtaTra.UIControls.VBCompatibleControls
Imports System.Windows.Input
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT.PitchFlair
    Partial Public Class MainWindow
        Inherits CustomChromeWindow

        Public Property CurrentViewModel As ViewModel

        Private Const FormName As String = "ReSlide"

		Public Sub New(ByVal viewModel As ViewModel, _
		               ByVal showErrorCommand As ICommand)
			MyBase.New(CType(mDOM.HostApp.HWND, IntPtr))
			InitializeComponent()

            ' A null view model is replaced by a new one built with the error command, so
            ' CurrentViewModel is set before the handlers below attach to it.
            If viewModel Is Nothing Then
				viewModel = New ViewModel(showErrorCommand)
			End If

			CurrentViewModel = viewModel
            DataContext = CurrentViewModel
			
            AddHandler CurrentViewModel.CloseRequested, Sub(sender, args) Me.Close()
			
			AddHandler CurrentViewModel.ClosePopupRequested, AddressOf ClosePopup

			AddHandler Me.Closing, Sub(sender As Object, args As ComponentModel.CancelEventArgs)
				                       CurrentViewModel.SaveSettings()
			                       End Sub

            InitTrackedWindow(New TrackedPosition(mDOM.oDMVBLib.iProduct, FormName))
		End Sub
		
		<System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage>
        Private Sub ClosePopup()
			welcomePopup.IsOpen = False
		End Sub
		
        <System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage>
        Private Sub Hyperlink_RequestNavigate(sender As System.Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
            Try
                ' The started process is disposed at once because only the launch matters, and
                ' marking the event handled stops further handling of the navigation.
                Using link = Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
                End Using

                e.Handled = True
            Catch ex As Exception
                Logger.LogError("Error launching hyperlink", ex)
            End Try
        End Sub
		
    End Class
End Namespace
