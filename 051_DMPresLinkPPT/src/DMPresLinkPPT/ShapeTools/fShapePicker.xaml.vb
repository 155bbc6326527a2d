' A custom-chrome window that shows a shape picker bound to a ShapePickerViewModel, with OK and
' Cancel buttons added to its right-hand control area. OK closes the window only when the view
' model reports a valid selection, and it sets AcceptedSelection first. Cancel closes the window
' and leaves AcceptedSelection False, so callers read that property after the window closes.
Imports BrataRex.DynamicControlBar
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT.ShapeTools
Public Class fShapePicker
  Inherits BrataRex.CustomChromeWindow


  Private _acceptedSelection As Boolean = False
  Private _ShowMinimizeMaximize As Boolean = False

  Public Sub New(ByVal viewModel As ShapePickerViewModel)
    MyBase.New(New IntPtr(HostApp.HWND))
    Me.DataContext = viewModel

    ' DataContext is set before the XAML loads, so its bindings resolve against the view model.
    Me.InitializeComponent()
    AddControlModels()

    Me.Name = "QAwndShapePicker"
  End Sub

  Protected Overrides ReadOnly Property ShowMinimizeMaximize As Boolean
    Get
      Return _ShowMinimizeMaximize
    End Get
  End Property

  Private ReadOnly Property ActiveViewModel As ShapePickerViewModel
    Get
      Return CType(Me.DataContext, ShapePickerViewModel)
    End Get
  End Property

  Private Sub AddControlModels()
    Dim groupOkButtonWrapper = New ButtonDataModel("QAbtnOk", "OK", New DMUtilities.RelayCommand(AddressOf QAbtnOk_Click, Nothing), "", True, False)
    Me.RightControlModelsSource.Add(groupOkButtonWrapper)

    Dim groupCancelButtonWrapper = New ButtonDataModel("QAbtnCancel", "Cancel", New DMUtilities.RelayCommand(AddressOf QAbtnCancel_Click, Nothing), "", False, True)
    Me.RightControlModelsSource.Add(groupCancelButtonWrapper)
  End Sub

    Public ReadOnly Property AcceptedSelection As Boolean
        Get
            Return _acceptedSelection
        End Get
    End Property

  Private Sub QAbtnOk_Click()
    Try
      ' With an invalid selection the window stays open and AcceptedSelection stays False.
      If Me.ActiveViewModel.IsSelectionValid Then
        Me._acceptedSelection = True
        Me.Close()
      End If
    Catch ex As Exception
      ' Any exception is logged, and the window is left open.
      Logger.LogError("Error while accepting selection", ex)
    End Try
  End Sub

  Private Sub QAbtnCancel_Click()
    Try
      Me.Close()
    Catch ex As Exception
      Logger.LogError("Error while canceling selection", ex)
    End Try
  End Sub
End Class
End Namespace
