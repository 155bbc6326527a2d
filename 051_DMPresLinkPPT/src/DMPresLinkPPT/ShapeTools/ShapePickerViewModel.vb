Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports EvtaTra.Utilities


Namespace DMPresLinkPPT.ShapeTools


''' <summary>
''' The base view model for a shape picker dialog.
''' This includes:
''' 
''' 1. Standard <see cref="System.ComponentModel.INotifyPropertyChanged"/> implementation.
''' 2. <see cref="PowerPointSelectionModel"/> to access the PowerPoint environment
''' 3. Common properties such as <see cref="ShapePickerViewModel.SelectionPrompt"/>
''' and <see cref="ShapePickerViewModel.IsSelectionValid"/>
''' </summary>
Public MustInherit Class ShapePickerViewModel
    Implements INotifyPropertyChanged
    Implements IDisposable

    Private ReadOnly _selectionPrompt As String
    Private _SelectionModel As PowerPointSelectionModel
    Private _ShowUndoWarningMessage As Boolean

    ''' <summary>
    ''' A PowerPoint Selection Model. Watches the PowerPoint Current Slide and Selection for change events and
    ''' remembers state. Also validates selection according to certain rules
    ''' </summary>
    Protected Property SelectionModel As PowerPointSelectionModel
        Get
            Return _SelectionModel
        End Get
        Set(ByVal value As PowerPointSelectionModel)
            _SelectionModel = value
        End Set
    End Property

    ''' <summary>
    ''' The selection prompt that will appear in the shape picker dialog
    ''' </summary>
    Public ReadOnly Property SelectionPrompt As String
        Get
            Return _selectionPrompt
        End Get
    End Property

    ''' <summary>
    ''' Whether the current selection is valid based on the current <see cref="PowerPointSelectionModel"/> state
    ''' </summary>
    Public Overridable ReadOnly Property IsSelectionValid As Boolean
        Get
            ' Only the ValidSelection state counts as valid. Every other state, including ones
            ' added to the model later, reads as invalid unless a subclass overrides this.
            Return SelectionModel.CurrentState = PowerPointSelectionModel.SelectionState.ValidSelection
        End Get
    End Property

    ''' <summary>
    ''' Whether to show the warning message to users that the operation cannot be undone
    ''' </summary>
    Public ReadOnly Property ShowUndoWarningMessage As Boolean
        Get
            Return _ShowUndoWarningMessage
        End Get
    End Property

    ''' <summary>
    ''' The feedback string displayed in the shape picker dialog when a valid selection is made by the user. This string should:
    '''  - Indicate what shape is selected.
    '''  - Be more user-friendly (talking specifically about the objects that are selected as opposed to state of the selection in general).
    ''' </summary>
    Public MustOverride ReadOnly Property ValidSelectionFeedback As String

    ''' <summary>
    ''' The feedback string  displayed in the shape picker dialog when an invalid selection is made by the user. This string should:
    ''' - Indicate how to fix the selection. 
    ''' - Be more user-friendly (talking specifically about the objects that are selected as opposed to state of the selection in general).
    ''' </summary>
    Public MustOverride ReadOnly Property InvalidSelectionFeedback As String

    ''' <summary>
    ''' The window title for the shape picker window. This should indicate what shapes the user is meant to select in the dialog.
    ''' </summary>
    ''' <returns></returns>
    Public MustOverride ReadOnly Property WindowTitle As String

    ''' <summary>
    ''' The implementation for <see cref="INotifyPropertyChanged.PropertyChanged"/>.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(selectionModel As PowerPointSelectionModel, Optional selectionPrompt As String = Nothing, Optional showUndoWarningMessage As Boolean = False)
        ' Checked first because the AddHandler below dereferences the model. A Nothing model would
        ' fail there with a less useful exception.
        If selectionModel Is Nothing Then Throw New ArgumentNullException(NameOf(selectionModel))

        Me.SelectionModel = selectionModel
        ' No default is applied, so a caller that omits the prompt leaves SelectionPrompt as
        ' Nothing.
        _selectionPrompt = selectionPrompt
        _ShowUndoWarningMessage = showUndoWarningMessage

        ' The model's event now holds a reference to this view model, so this instance stays
        ' reachable while the model lives. It stays that way until Dispose removes the handler.
        AddHandler Me.SelectionModel.PropertyChanged, AddressOf ModelChanged
    End Sub

    ''' <summary>
    ''' Updates the properties that are relevant to the view (i.e., <see cref="ShapePickerViewModel.ValidSelectionFeedback"/>) when the selection
    ''' model state changes
    ''' </summary>
    Private Sub ModelChanged(sender As Object, e As PropertyChangedEventArgs)
        ' This literal must match the model's property name exactly. Unlike the NameOf below, a
        ' rename of that property is not checked by the compiler, and the feedback would silently
        ' stop updating.
        If e.PropertyName = "SelectedShapes" Then
            ' Valid feedback depends only on the selected shapes. The validity flag and invalid
            ' feedback depend only on CurrentState, so each change raises just its own dependents.
            OnPropertyChanged(NameOf(ValidSelectionFeedback))
        ElseIf e.PropertyName = NameOf(SelectionModel.CurrentState) Then
            OnPropertyChanged(NameOf(IsSelectionValid))
            OnPropertyChanged(NameOf(InvalidSelectionFeedback))
        End If
    End Sub


    ''' <summary>
    ''' The standard property changed implementation that fires the <see cref="INotifyPropertyChanged.PropertyChanged"/> event.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        ' Raised synchronously on whatever thread raised the model's event. When propertyName is
        ' omitted, it defaults to the calling member's name.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


    Private _haveDisposed As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Repeated calls after the first do nothing. The handler is removed only on the disposing
        ' path.
        If Not _haveDisposed AndAlso disposing Then
            Try
                ' Removes the delegate matching the one added in the constructor. A failure is
                ' logged rather than thrown, so Dispose never throws from here.
                RemoveHandler SelectionModel.PropertyChanged, AddressOf ModelChanged
            Catch ex As Exception
                ' We don't want to throw unhandled exceptions during disposal.
                Logger.LogError("Error while removing property changed event handler", ex)
            End Try
        End If

        ' Set even when disposing is False, so a later Dispose(True) will not remove the handler.
        _haveDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

End Class

End Namespace
