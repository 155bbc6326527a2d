' Shows the align-to-table settings window for a ConfiguratorViewModel and reports the accepted
' settings through a callback. Show picks the target table first. With exactly one table it uses
' that table directly, and with several it asks the user to select a table shape on the slide and
' opens the window only after that choice. ChangeTable hides the window and calls Show again with
' the remembered show mode, which repeats the table prompt. OK closes the window and then hands
' the configuration to the callback, but only if the shapes fit. Cancel closes without calling it.
' Errors are logged here and not rethrown.
Imports System.Windows.Threading
Imports BrataRex
Imports BrataRex.DynamicControlBar
Imports DMPresLinkPPT.ShapeTools
Imports EvtaTra.Models
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Utilities
Imports DMUtilities
Imports DMVBLibB
Imports Microsoft.Office.Interop

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToTable
''' <summary>
''' Interaction logic for fConfiguratorView.xaml
''' </summary>
Partial Public Class fConfiguratorView
    Inherits CustomChromeWindow

#Region "Fields"
    Private _acceptConfigurationCallback As Action(Of Operation.Configuration)

    Private _originalShowMode As FormShowConstants
#End Region

#Region "Constructors"
    Public Sub New(ByVal viewModel As ConfiguratorViewModel, ByVal acceptedConfigurationCallback As Action(Of Operation.Configuration))
        ' The base window is created with the host application's window handle.
        MyBase.New(New System.IntPtr(HostApp.HWND))

        If (viewModel Is Nothing) Then
            Throw New ArgumentNullException("viewModel")
        End If

        ' The callback may be Nothing, and the invocation on OK is null-conditional to allow for
        ' that.
        _acceptConfigurationCallback = acceptedConfigurationCallback

        ' The view model becomes the DataContext before InitializeComponent, and ActiveViewModel
        ' casts it back whenever it is needed.
        Me.DataContext = viewModel

        InitializeComponent()
        AddControlModels()

        Me.Name = "QAwndAlignToTable"
        
    End Sub

#End Region

#Region "Properties"

    Protected Overrides ReadOnly Property ShowMinimizeMaximize As Boolean
        Get
            Return False
        End Get
    End Property

    Public Property ChangeTableCommand As New RelayCommand(AddressOf ChangeTable, Nothing)

    Private ReadOnly Property ActiveViewModel As ConfiguratorViewModel
        Get
            Return DirectCast(DataContext, ConfiguratorViewModel)
        End Get
    End Property

#End Region

#Region "Functions"

    Public Overrides Sub Show(ByVal showMode As EvtaTra.Models.FormShowConstants)
        Try
            ' This exception is caught by the handler at the end of the method and only logged, so
            ' the window simply does not appear.
            If (ActiveViewModel.AvailableTables.Length = 0) Then
                Throw New InvalidOperationException("Cannot show when there are no available tables")
            End If

            ''No need to prompt the user to select a table if there is only one table on the given slide
            If (ActiveViewModel.AvailableTables.Length = 1) Then
                ActiveViewModel.TargetTable = ActiveViewModel.AvailableTables(0)
                ShowAndTrackMode(showMode)
                Return
            End If

            ' The callback runs after the user's selection. If nothing was selected and no table
            ' was chosen earlier, the window stays hidden. If a table is already set, for example
            ' when ChangeTable is reselecting, the earlier table is kept and the window is shown
            ' again.
            ShapeToolsUtilities.PromptUserToSelectSingleShape(Sub(selectedShape)
                                                                    If (selectedShape Is Nothing) Then
                                                                        If (ActiveViewModel.TargetTable Is Nothing) Then
                                                                            ''No shape was selected and there is no selected table.  We should not show the configurator
                                                                            Return
                                                                        End If
                                                                    Else
                                                                        ' The selection model's filter only accepts shapes
                                                                        ' whose HasTable is msoTrue, so the selected shape
                                                                        ' carries a table.
                                                                        ActiveViewModel.TargetTable = selectedShape.Table
                                                                    End If

                                                                    ShowAndTrackMode(showMode)

                                                                End Sub,
                                                                  New PowerPointSelectionModel(HostApp,
                                                                                               Function(shape) shape.HasTable = Microsoft.Office.Core.MsoTriState.msoTrue,
                                                                                               False,
                                                                                               True,
                                                                                               PowerPointOriginalSelectionBehavior.InvalidateSelectionWithinOriginalSelection),
                                                              "Table",
                                                              Nothing,
                                                              False)

        Catch ex As Exception
            Logger.LogError("Error while attempting to show configurator", ex)
        End Try
    End Sub

    Private Sub ShowAndTrackMode(showMode As EvtaTra.Models.FormShowConstants)
        ' The mode is stored so that ChangeTable can reopen the window the same way.
        _originalShowMode = showMode
        MyBase.Show(showMode)
    End Sub

    Private Sub ChangeTable()
        Try
            ' Because Show runs again, the selection prompt appears when there are several tables.
            ' With a single table, that table is reassigned and the window reopens.
            Hide()
            Show(_originalShowMode)
        Catch ex As Exception
            Logger.LogError("Error while changing table", ex)
        End Try
    End Sub

#End Region

#Region "Private Methods"

    Private Sub AddControlModels()

        ' OK and Cancel are added to the base window's right-hand control area, each bound to a
        ' RelayCommand for its handler.
        MyBase.RightControlModelsSource.Add(New ButtonDataModel("QAbtnOk", "OK", New RelayCommand(AddressOf QAbtnOk_Click, Nothing), "", True, False))
        MyBase.RightControlModelsSource.Add(New ButtonDataModel("QAbtnCancel", "Cancel", New RelayCommand(AddressOf QAbtnCancel_Click, Nothing), "", False, True))

    End Sub

    Private Sub QAbtnOk_Click()
        Try
            ' When the shapes do not fit, a message box is shown and the window stays open, so the
            ' user can change the start cell, direction or table.
            If Not ActiveViewModel.CanShapesFitIntoTable Then
                iScreen.DMMsgBox("", "There are too many objects selected for the number of cells available.", MsgBoxStyle.OkOnly, dmPlainCaption(), Nothing, 0UI)
                Return
            End If


            ' The window closes before the callback runs, so the alignment work happens with the
            ' window already gone.
            Me.Close()

            Try
                ' A failure inside the callback is logged under its own message, separate from a
                ' failure in the accept step itself.
                _acceptConfigurationCallback?.Invoke(ActiveViewModel.Configuration)
            Catch ex As Exception
                Logger.LogError("Error while invoking accepted configuration callback", ex)
            End Try

        Catch ex As Exception
            Logger.LogError("Error while accepting configuration", ex)
        End Try

    End Sub

    Private Sub QAbtnCancel_Click()
        Try
            ' Cancel only closes the window, so the callback is never called and the settings are
            ' discarded.
            Me.Close()
        Catch ex As Exception
            Logger.LogError("Error while canceling configuration", ex)
        End Try
    End Sub

#End Region

End Class

End Namespace
