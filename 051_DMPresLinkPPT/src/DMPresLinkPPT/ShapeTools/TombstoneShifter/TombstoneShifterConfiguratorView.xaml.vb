' A dialog window, owned by the PowerPoint main window, for picking where a tombstone goes. It is
' bound to a shape-picker view model and adds OK and Cancel buttons to its control bar. OK closes
' the window only when the view model reports a valid selection, and it records acceptance in
' AcceptedSelection. Cancel closes without setting that flag, and the Closed handler in Operation
' reads the flag.
Imports System.Windows
Imports BrataRex
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT.ShapeTools.TombstoneShifter
    Public Class TombstoneShifterConfiguratorView
        Inherits CustomChromeWindow
        Private _acceptedSelection As Boolean = False
        Private _ShowMinimizeMaximize As Boolean = False
        ''' <summary>
        ''' Always returns False, since the backing field is never changed.
        ''' </summary>
        Protected Overrides ReadOnly Property ShowMinimizeMaximize As Boolean
            Get
                Return _ShowMinimizeMaximize
            End Get
        End Property

        Public Sub New(viewModel As ShapePickerViewModel)
            MyBase.New(mDOM.HostApp.HWND)

            '** Set the data context of the view to the view model.
            DataContext = viewModel

            '** This call is required by the designer.
            InitializeComponent()

            '** Configure OK and Cancel buttons.
            AddControlModels()

            '** Add any initialization after the InitializeComponent() call.
            Me.Name = "QAwndTombstoneShifterConfigurator"
        End Sub

        Private ReadOnly Property ActiveViewModel As ShapePickerViewModel
            Get
                Return DirectCast(DataContext, ShapePickerViewModel)
            End Get
        End Property

        Private Sub AddControlModels()
            Dim okButton As New DynamicControlBar.ButtonDataModel("QAbtnOk", "OK", New DMUtilities.RelayCommand(AddressOf QAbtnOk_Click, Nothing), "", True, False)
            RightControlModelsSource.Add(okButton)

            Dim cancelButton As New DynamicControlBar.ButtonDataModel("QAbtnCancel", "Cancel", New DMUtilities.RelayCommand(AddressOf QAbtnCancel_Click, Nothing), "", False, True)
            RightControlModelsSource.Add(cancelButton)
        End Sub

        ''' <summary>
        ''' The caller reads this after Closed. It stays False unless OK succeeded.
        ''' </summary>
        Public ReadOnly Property AcceptedSelection As Boolean
            Get
                Return _acceptedSelection
            End Get
        End Property

        Private Sub QAbtnOk_Click()
            Try
                ' An invalid selection leaves the window open with nothing recorded, so the user
                ' can correct the pick.
                If Not ActiveViewModel.IsSelectionValid Then Return
                _acceptedSelection = True
                Close()
            Catch ex As Exception
                Logger.LogError("Error while accepting selection", ex)
            End Try
        End Sub

        Private Sub QAbtnCancel_Click()
            Try
                Close()
            Catch ex As Exception
                Logger.LogError("Error while cancelling selection", ex)
            End Try
        End Sub
    End Class
End Namespace
