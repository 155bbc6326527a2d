' A dialog for arranging shapes into a grid: the user sets the options, and the accepted Model is
' passed to a callback supplied by the caller. The ViewModel is the DataContext, and OK and Cancel
' buttons are added to the window's right-hand controls. Two commands hide the window so the user
' can work on the slide. One highlights shapes with default names so they can be renamed; the
' other picks a placeholder shape. Both reopen the window with the show mode recorded by the last
' Show call.
Imports BrataRex
Imports BrataRex.DynamicControlBar
Imports DMPPTLib
Imports EvtaTra
Imports EvtaTra.Models
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Utilities
Imports DMUtilities
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT.ShapeTools.AutoFormatShapesToGrid

Public Class View
    Inherits CustomChromeWindow

    Private ReadOnly _viewModel As ViewModel
    Private _acceptedModelCallback As Action(Of Model)
    ''' <summary>
    ''' Set by Show, so that the command handlers can reopen the window in the same mode after
    ''' hiding it.
    ''' </summary>
    Private _originalShowMode As FormShowConstants
    ''' <summary>
    ''' Both commands are created once, at field initialisation, and exposed through read-only
    ''' properties for binding.
    ''' </summary>
    Private _RenameShapesCommand As RelayCommand = New RelayCommand(AddressOf QAbtnRenameShapes_Click, Nothing)
    Private _SelectPlaceholderCommand As RelayCommand = New RelayCommand(AddressOf QAbtnSelectPlaceholder_Click, Nothing)

    Public Sub New(viewModel As ViewModel, acceptedModelCallback As Action(Of Model))
        MyBase.New(HostApp.HWND)
        If viewModel Is Nothing Then Throw New ArgumentNullException("viewModel")
        _viewModel = viewModel
        DataContext = viewModel
        _acceptedModelCallback = acceptedModelCallback

        InitializeComponent()
        AddControlModels()
        Caption = "Auto-Format Shapes To Grid"
        Name = "QAwndAutoFormatShapesToGrid"
    End Sub

    Public Overrides Sub Show(showMode As FormShowConstants)
        _originalShowMode = showMode
        MyBase.Show(showMode)
    End Sub

    Public ReadOnly Property RenameShapesCommand As RelayCommand
        Get
            Return _RenameShapesCommand
        End Get
    End Property

    Public ReadOnly Property SelectPlaceholderCommand As RelayCommand
        Get
            Return _SelectPlaceholderCommand
        End Get
    End Property

    ''' <summary>
    ''' OK runs validation and may invoke the callback; Cancel only closes the window.
    ''' </summary>
    Private Sub AddControlModels()
        Dim OK As New ButtonDataModel("QAbtnOk", "OK", New RelayCommand(AddressOf QAbtnOK_Click, Nothing), "", True, False)
        Me.RightControlModelsSource.Add(OK)

        Dim Cancel As New ButtonDataModel("QAbtnCancel", "Cancel", New RelayCommand(AddressOf QAbtnCancel_Click, Nothing), "", False, True)
        Me.RightControlModelsSource.Add(Cancel)
    End Sub

    Private Sub QAbtnRenameShapes_Click()
        ' These are declared outside the Try so the Catch can dispose whichever ones were created.
        ' The null-conditional calls skip any that were never reached.
        Dim selectionRestorer As ShapeSelectionRestorer = Nothing
        Dim selectionPaneVisibilityRestorer As SelectionPaneVisibilityRestorer = Nothing
        Dim glow As ShapesGlowHighlighter = Nothing
        Try
            Me.Hide()
            selectionRestorer = New ShapeSelectionRestorer()
            selectionPaneVisibilityRestorer = New SelectionPaneVisibilityRestorer()
            ' Clears the current selection so only the user's new picks count. The earlier
            ' selection stays with selectionRestorer until it is disposed.
            HostApp.ActiveWindow.Selection.Unselect()

            glow = ShapesGlowHighlighter.Highlight(_viewModel.ShapesWithDefaultNames, Nothing, 5.0F, 0.0F)
            ' The first callback disposes the helpers, marks the default-name warning as Reviewed
            ' and reopens the window. The second closes the window for good, so the whole dialog
            ' ends without applying anything.
            PromptForUserAction.ShowDialog(
                "Rename Shapes",
                "Please select any highlighted shapes within the slide and use the Selection Pane to rename them, then click 'OK' to continue.",
                HostApp.HWND,
                Sub()
                    selectionPaneVisibilityRestorer?.Dispose()
                    glow?.Dispose()
                    selectionRestorer?.Dispose()
                    _viewModel.DefaultShapeNamesWarning = ViewModel.DefaultShapeNamesStatus.Reviewed
                    Me.Show(_originalShowMode)
                End Sub,
                Sub()
                    Me.Close()
                    selectionPaneVisibilityRestorer?.Dispose()
                    glow?.Dispose()
                    selectionRestorer?.Dispose()
                End Sub)
            ' Gives focus to the document window so the highlighted shapes can be clicked.
            HostApp.ActiveWindow.Activate()
        Catch ex As Exception

            ' Undoes the temporary state and reopens the window, leaving manual renaming as the
            ' fallback.
            Logger.LogError(ex)
            selectionPaneVisibilityRestorer?.Dispose()
            glow?.Dispose()
            selectionRestorer?.Dispose()
            DMVBLibB.iScreen.DMMsgBox("", "BelreVo was unable to rename shapes. Please try again or use PowerPoints Selection Pane (Alt + F10) to rename any shapes. If the issue persists, please contact BelreVo Support.", MsgBoxStyle.OkOnly, "", Nothing, 0UI)
            Me.Show(_originalShowMode)
        End Try
    End Sub

    Private Sub QAbtnSelectPlaceholder_Click()
        Dim selectionModel As New PowerPointSelectionModel(HostApp, Nothing, False, True, PowerPointOriginalSelectionBehavior.InvalidateSelectionWithinOriginalSelection)
        ' A Nothing shape leaves the current placeholder unchanged, but the window is shown again
        ' either way.
        ShapeToolsUtilities.PromptUserToSelectSingleShape(
            Sub(selectedShape As PowerPoint.Shape)
                If selectedShape IsNot Nothing Then
                    _viewModel.PlaceholderShape = selectedShape
                End If
                Me.Show(_originalShowMode)
            End Sub, selectionModel, Nothing, Nothing, False)
        Me.Hide()
    End Sub

    Private Sub QAbtnOK_Click()
        Try
            ' The checks run in order: placeholder, spacing, then fit. The first one that fails
            ' shows its message and returns with the window still open, so nothing moves.
            If _viewModel.IsPlaceholderShapeMissing() Then
                DMVBLibB.iScreen.DMMsgBox("", "Please select an object on the slide as a placeholder grid.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption(), Nothing, 0UI)
                Exit Sub
            End If

            If Not _viewModel.AreRowAndColumnSpacingValid() Then
                DMVBLibB.iScreen.DMMsgBox("", "Please make sure the row && column spacing sizes are less than the grid size.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption(), Nothing, 0UI)
                Exit Sub
            End If

            If Not _viewModel.CanShapesFitIntoGrid() Then
                DMVBLibB.iScreen.DMMsgBox("", "The selected shapes cannot fit inside the grid as configured. Please increase the grid size and/or decrease the grid spacing.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption(), Nothing, 0UI)
                Exit Sub
            End If

            ' The window closes before the callback runs. If no callback was supplied, OK just
            ' closes the window.
            Me.Close()
            _acceptedModelCallback?.Invoke(_viewModel.Model)
        Catch ex As Exception
            Logger.LogError(ex)
            DMVBLibB.iScreen.DMMsgBox("", "Unable to auto-format the shapes to the grid. Please try again.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption(), Nothing, 0UI)
        End Try

    End Sub

    ''' <summary>Closes the dialog; the callback is not called, so no shape moves.</summary>
    Private Sub QAbtnCancel_Click()
        Me.Close()
    End Sub

End Class
End Namespace
