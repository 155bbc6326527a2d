' Dialog window for the stack tool, bound to its view model, with OK and Cancel buttons added in
' code to the right-hand button area. OK runs the view model's Apply and then closes; Cancel
' closes without changing anything.
Imports BrataRex
Imports BrataRex.DynamicControlBar
Imports DMUtilities
Imports BelreVo.Utilities.Atlas

Namespace DMPresLinkPPT.ShapeTools.StackShapes
    Public Class StackShapesView : Inherits CustomChromeWindow
        Private ReadOnly _viewModel As StackShapesViewModel

        Public Sub New(viewModel As StackShapesViewModel)
            MyBase.New(New IntPtr(mDOM.HostApp.HWND))
            ' The null check comes after the base call because VB requires MyBase.New to be the
            ' first statement.
            If viewModel Is Nothing Then Throw New ArgumentNullException(NameOf(viewModel))

            Me._viewModel = viewModel
            DataContext = viewModel

            InitializeComponent()

            AddControlModels()

            Name = "QAwndStackShapes"
        End Sub

        Protected Overrides ReadOnly Property ShowMinimizeMaximize As Boolean
            Get
                Return False
            End Get
        End Property

        Private Sub AddControlModels()
            Dim okButtonModel = New ButtonDataModel _
                              ("QAbtnOk", "OK", New DMUtilities.RelayCommand(AddressOf QAbtnOK_Click), "", True)
            RightControlModelsSource.Add(okButtonModel)

            Dim cancelButtonModel = New ButtonDataModel _
                              ("QAbtnCancel", "Cancel", New DMUtilities.RelayCommand(AddressOf QAbtnCancel_Click), "", False, True)
            RightControlModelsSource.Add(cancelButtonModel)
        End Sub

        Private Sub QAbtnOK_Click()
            ' If Apply throws, the error is logged and the window stays open. Apply reports its
            ' own stacking failures and returns normally, so those still close the window.
            Try
                _viewModel.Apply()
                Close()
            Catch ex As Exception
                EvtaTra.Utilities.Logger.LogError(ex)
            End Try
        End Sub

        Private Sub QAbtnCancel_Click()
            Close()
        End Sub
    End Class
End Namespace
