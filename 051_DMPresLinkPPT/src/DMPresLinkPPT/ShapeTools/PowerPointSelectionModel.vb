Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports EvtaTra.Utilities
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT.ShapeTools
Partial Public Class PowerPointSelectionModel
  Implements INotifyPropertyChanged, IDisposable

  Private ReadOnly _originalSlide As PowerPoint.Slide
  Protected ReadOnly OriginalShapeSelection As PowerPoint.ShapeRange
  Private ReadOnly _application As PowerPoint.Application
  Private ReadOnly _customShapeFilter As Func(Of PowerPoint.Shape, Boolean)
  Private ReadOnly _allowMultiSelect As Boolean
  Private ReadOnly _originalSelectionBehavior As PowerPointOriginalSelectionBehavior
  Private _selectedShapes As List(Of PowerPoint.Shape)
  Private _currentState As SelectionState

  Private _shapeRestorer As DMPPTLib.ShapeSelectionRestorer

  'Used to know that current select came from code instead of the user, so no user code is needed
  Private _codeInvokedSelection As Boolean

  Private _haveDisposed As Boolean

  ''' <summary>
  ''' Runs against the live PowerPoint selection. The group subclass overrides it to look for a
  ''' selected child shape range first.
  ''' </summary>
  Protected Overridable Function GetOriginalShapeSelection() As PowerPoint.ShapeRange
    Return DMPPTLib.SafePPTCalls.TryGetSelectedShapeRange(Nothing)
  End Function

  Public Property SelectedShapes As List(Of PowerPoint.Shape)
    Get
      Return _selectedShapes
    End Get
    Private Set(value As List(Of PowerPoint.Shape))
      ' List.Equals compares references, so any new list instance raises PropertyChanged.
      ' Assigning Nothing while already Nothing does not.
      If (_selectedShapes Is Nothing AndAlso value IsNot Nothing) OrElse
      (_selectedShapes IsNot Nothing AndAlso _selectedShapes.Equals(value) = False) Then
        _selectedShapes = value
        Me.OnPropertyChanged()

      End If
    End Set
  End Property

  Public Property CurrentState As SelectionState
    Get
      Return _currentState
    End Get
    Private Set(value As SelectionState)
      If _currentState <> value Then
        _currentState = value
        Me.OnPropertyChanged()
      End If
    End Set
  End Property

  ''' <summary>
  ''' ValidSelection is the enum's zero value, so it is also the default of an unset field.
  ''' </summary>
  Public Enum SelectionState
    ValidSelection
    NoneSelected
    BrokenShapeSelected
    PastedChildShapeSelected
    SingleSelected
    MultipleSelected
    InOriginalSelection
    OutsideOriginalSelection
    ChangedSlide
    CustomFiltered
  End Enum

#Region "Selection Logic"
  ''' <summary>
  ''' A missing selection or a slide selection needs no handling. Under
  ''' InvalidateSelectionWithinOriginalSelection the selection goes through full validation. Any
  ''' other behavior just clears it.
  ''' </summary>
  Private Sub ProcessOriginalSelection(originalSelection As PowerPoint.Selection)
    If originalSelection Is Nothing Then
      Return
    End If

    If originalSelection.Type = PpSelectionType.ppSelectionSlides Then
      Return
    End If

    Select Case _originalSelectionBehavior
      Case PowerPointOriginalSelectionBehavior.InvalidateSelectionWithinOriginalSelection
        ProcessUserSelection(originalSelection)
      Case Else
        originalSelection?.Unselect()
    End Select

  End Sub

  Private Sub OnPowerPointSelectionChange(selection As PowerPoint.Selection)
    Try
      'Handle situations that occur when code made a selection change (either for original selection, or
      'when code invalidates a selection) instead of user made a selection change
      If _codeInvokedSelection Then
        _codeInvokedSelection = False
        Return
      End If

      ProcessUserSelection(selection)
    Catch ex As Exception
      Logger.LogError(ex)
    End Try
  End Sub

  Protected Overridable Sub ProcessUserSelection(selection As PowerPoint.Selection)
    ' Cleared first so that every failed check below leaves SelectedShapes empty and listeners
    ' still hear about the change.
    SelectedShapes = New List(Of PowerPoint.Shape)

    'Process NoneSelected
    If selection Is Nothing OrElse selection.Type = PpSelectionType.ppSelectionNone Then
      Me.CurrentState = SelectionState.NoneSelected
      Return
    End If

    'Process selection...don't need to validate options since ones not allowed were configured out of available selections
    'Do need to process and validate shapes in regards to:  custom filter, original shape, original slide.
    'First determine shapes selected
    Dim currentSelectedShapes As List(Of PowerPoint.Shape)

    'Process selections with shapes
    Select Case selection.Type
      Case PpSelectionType.ppSelectionShapes
        currentSelectedShapes = GetShapesFromShapeSelection(selection)
      Case PpSelectionType.ppSelectionText
        currentSelectedShapes = GetShapesFromTextSelection(selection)
      Case PpSelectionType.ppSelectionSlides
        ProcessSlideSelection(selection)
        Return
    End Select

    'Second do additional validation
    If IsCurrentSelectionValid(currentSelectedShapes, selection) Then
      Me.SelectedShapes = currentSelectedShapes
      Me.CurrentState = SelectionState.ValidSelection
    End If
  End Sub

  ''' <summary>
  ''' Checks run in a fixed order and stop at the first failure: count, multi-select, then per shape
  ''' usability, slide, original-selection rule, custom filter. Each failure sets CurrentState. Only
  ''' the no-shapes and unusable-shape cases leave the PowerPoint selection in place.
  ''' </summary>
  Protected Overridable Function IsCurrentSelectionValid(ByVal currentSelectedShapes As List(Of PowerPoint.Shape), selection As PowerPoint.Selection) As Boolean
    'None selected
    If currentSelectedShapes Is Nothing OrElse currentSelectedShapes.Count = 0 Then
      InvalidateSelection(selection, SelectionState.NoneSelected, False)
      Return False
    End If

    'Multiple selected
    If currentSelectedShapes.Count > 1 AndAlso Not _allowMultiSelect Then
      InvalidateSelection(selection, SelectionState.MultipleSelected)
      Return False
    End If

    For Each shape In currentSelectedShapes
      If shape Is Nothing Then
        ' The exception reaches the catch in OnPowerPointSelectionChange and is logged, with
        ' SelectedShapes already empty.
        Throw New ArgumentException("Expected only non-null shapes in collection.", NameOf(currentSelectedShapes))
      End If

      'Broken shape
      If Not IsShapeUsable(shape) Then
        InvalidateSelection(selection, GetStateOfUnusableShape(), False)
        Return False
      End If

      'Selected shape was copied from another presentation and pasted
      If Not IsShapeInOriginalSlide(shape) Then
        InvalidateSelection(selection, SelectionState.ChangedSlide)
        ' Moves the view back to the slide the picker was opened on.
        SelectOriginalSlide()
        Return False
      End If

      Select Case _originalSelectionBehavior
        Case PowerPointOriginalSelectionBehavior.InvalidateSelectionWithinOriginalSelection
          'If a selected shape was already selected when picker originally opened
          If IsShapeInOriginalSelection(shape) Then
            InvalidateSelection(selection, SelectionState.InOriginalSelection)
            Return False
          End If
        Case PowerPointOriginalSelectionBehavior.RequireSelectionWithinOriginalSelection
          If Not IsShapeInOriginalSelection(shape) Then
            InvalidateSelection(selection, SelectionState.OutsideOriginalSelection)
            Return False
          End If
        Case PowerPointOriginalSelectionBehavior.IgnoreRelationToOriginalSelection
          'no-op
      End Select

      If Not IsShapeAllowedByCustomFilter(shape) Then
        InvalidateSelection(selection, SelectionState.CustomFiltered)
        Return False
      End If
    Next

    Return True
  End Function

  'This depends on:
  ' -LinkGroup being able to handle allowing only grouped and ungrouped shapes together
  ' -Logo being able to handle allowing only pictures and autoshapes together
  Protected Overridable Function GetShapesFromShapeSelection(ByVal selection As PowerPoint.Selection) As List(Of PowerPoint.Shape)
    Return New List(Of PowerPoint.Shape)(selection.ShapeRange.Shapes)
  End Function

  'For text selection, only one shape is ever selected at a time
  Protected Overridable Function GetShapesFromTextSelection(ByVal selection As PowerPoint.Selection) As List(Of PowerPoint.Shape)
    ' Returns the shape or its group. Nothing ends as an empty list, which validation reports as
    ' NoneSelected.
    Dim shapeWithTextSelection = DMPPTLib.iPPTShape.GetShapeOrGroupWithSelectedTextRange()
    If shapeWithTextSelection Is Nothing Then
      'This would only happen if: 1) original shape is deleted while PPT native text edit box is open, and changes are saved; 2) I didn't properly account for something here
      Return New List(Of PowerPoint.Shape)
    End If
    Return New List(Of PowerPoint.Shape)(New PowerPoint.Shape() {shapeWithTextSelection})
  End Function

  Private Sub ProcessSlideSelection(selection As PowerPoint.Selection)
    InvalidateSelection(selection, SelectionState.ChangedSlide)
    SelectOriginalSlide()
  End Sub

  Private Sub SelectOriginalSlide()
    'Setting to True allows switching between shape select and slide select back and forth without
    'the Original selection showing in PPT
    _codeInvokedSelection = True
    _originalSlide.Select()
  End Sub

  Friend Sub InvalidateSelection(selection As PowerPoint.Selection, newState As SelectionState, Optional shouldUnselectSelection As Boolean = True)
    Me.CurrentState = newState
    If shouldUnselectSelection Then
      ' Set before Unselect so the selection change that Unselect causes is skipped rather than
      ' validated again.
      _codeInvokedSelection = True
      selection.Unselect()
    End If
  End Sub

  Protected Overridable Function IsShapeUsable(shape As PowerPoint.Shape) As Boolean
    ' A shape whose parent can't be read counts as broken.
    Return DMPPTLib.SafePPTCalls.TryGetShapeParent(shape) IsNot Nothing
  End Function

  Protected Overridable Function GetStateOfUnusableShape() As SelectionState
    Return SelectionState.BrokenShapeSelected
  End Function

  Private Function IsShapeInOriginalSlide(shape As PowerPoint.Shape) As Boolean
    Dim parentSlide = DMPPTLib.SafePPTCalls.TryGetShapeParent(shape)
    If parentSlide IsNot Nothing Then
      Return parentSlide.Equals(_originalSlide)
    Else
      Return False
    End If
  End Function

  Private Function IsShapeInOriginalSelection(shape As PowerPoint.Shape) As Boolean
    ' With no original selection no shape is in it, so RequireSelectionWithinOriginalSelection
    ' rejects every shape.
    If OriginalShapeSelection Is Nothing Then
      Return False
    End If

    Dim originalSelectedShapes As List(Of PowerPoint.Shape) = New List(Of PowerPoint.Shape)(OriginalShapeSelection.Shapes)
    Return originalSelectedShapes.Contains(shape)
  End Function

  Private Function IsShapeAllowedByCustomFilter(shape As PowerPoint.Shape) As Boolean
    ' With no filter every shape is allowed.
    Return If(Me._customShapeFilter?.Invoke(shape), True)
  End Function
#End Region

#Region "INotifyPropertyChanged Implementation"
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Protected Sub OnPropertyChanged(<CallerMemberName> Optional ByVal name As String = Nothing)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
  End Sub
#End Region
End Class

''' <summary>
''' Single-shape picking limited to shapes inside the group that was selected when the picker
''' opened.
''' </summary>
Friend Class PowerPointSelectionModelWithinGroupShape
  Inherits PowerPointSelectionModel

  Private ReadOnly _originalSelectedGroup As PowerPoint.Shape
  Private _isBrokenChildShapeSelected As Boolean

#Region "Constructor"
  Public Sub New(application As PowerPoint.Application,
                 Optional restoreOriginalSelection As Boolean = True,
                 Optional originalSelectionBehavior As PowerPointOriginalSelectionBehavior = PowerPointOriginalSelectionBehavior.InvalidateSelectionWithinOriginalSelection)
    MyBase.New(application, Nothing, False, restoreOriginalSelection, originalSelectionBehavior)

    'Note that the order of commands is important to the selection restorer
    Try
      ' OriginalShapeSelection is a ReadOnly base field, so only the base constructor can set it,
      ' and it is set by now. When it is Nothing, this call throws.
      _originalSelectedGroup = GetOriginalSelectedGroup()

    Catch ex As Exception
      ' The caller never receives the instance, so it has to be disposed here before the exception
      ' leaves the constructor.
      Me.Dispose()
      Throw New InvalidOperationException(ex.Message)
    End Try
  End Sub
#End Region

#Region "Selection Logic"
  Protected Overrides Function GetOriginalShapeSelection() As PowerPoint.ShapeRange
    'Do this check first for possible selected child shapes first since GetOriginalSelectedGroup is next.  Seeing how our picker control saves the original selection and then
    'also has its selected before restoring the selection (saving and restoring original selection), GetOriginalSelectedGroup would then see the original selected group shape, not
    'findings its parent group like during normal selection code.  GetOriginalSelectedGroup has built-in handling for this, but it's just less errorprone, simpler and more efficient
    '(not doing repetitive iterations of code handling an opposite situation) to send this in the order received
    Dim shapeRangeWithSelectedChildShape As PowerPoint.ShapeRange = DMPPTLib.SafePPTCalls.TryGetSelectedChildShapeRange(Nothing)
    If shapeRangeWithSelectedChildShape IsNot Nothing Then
      Return shapeRangeWithSelectedChildShape
    End If

    Return MyBase.GetOriginalShapeSelection()
  End Function

  ''' <summary>
  ''' Tries three sources in order: the parent group of the original range, the range itself when it
  ''' is one group, then the current selection when it is one group. Otherwise it throws.
  ''' </summary>
  Private Function GetOriginalSelectedGroup() As PowerPoint.Shape
    If OriginalShapeSelection Is Nothing Then
      Throw New InvalidOperationException("No original selection.")
    End If

    'Return original selection's parent if it's a group
    Dim parentGroupOfShapeRange As PowerPoint.Shape = DMPPTLib.SafePPTCalls.TryGetParentGroupOfShapeRange(OriginalShapeSelection)
    If parentGroupOfShapeRange IsNot Nothing Then
      Return parentGroupOfShapeRange
    End If

    'Return original selection if it's a group
    'Note this should never get called, since original group returned as parent from GetParentGroupOfShapeRange first
    If OriginalShapeSelection.Type = MsoShapeType.msoGroup AndAlso OriginalShapeSelection.Count = 1 Then
      Return OriginalShapeSelection.Shapes()(0)
    End If

    'Handles situation previously described at beginning of GetOriginalShapeSelection
    Dim shapeRangeWithSelectedGroup As PowerPoint.ShapeRange = DMPPTLib.SafePPTCalls.TryGetSelectedShapeRange(Nothing)
    If shapeRangeWithSelectedGroup IsNot Nothing AndAlso shapeRangeWithSelectedGroup.Type = MsoShapeType.msoGroup AndAlso shapeRangeWithSelectedGroup.Count = 1 Then
      Return shapeRangeWithSelectedGroup.Shapes()(0)
    End If

    Throw New InvalidOperationException("Unable to find original selected group.")
  End Function

  Protected Overrides Sub ProcessUserSelection(ByVal selection As PowerPoint.Selection)
    ' Reset on every selection. GetShapesFrom* sets this flag, and IsShapeUsable and
    ' GetStateOfUnusableShape read it later in the same pass.
    _isBrokenChildShapeSelected = False
    MyBase.ProcessUserSelection(selection)
  End Sub

  Protected Overrides Function IsCurrentSelectionValid(ByVal currentSelectedShapes As List(Of PowerPoint.Shape), selection As PowerPoint.Selection) As Boolean
    If Not MyBase.IsCurrentSelectionValid(currentSelectedShapes, selection) Then
      Return False
    End If

    ' Every picked shape must lie inside the original group, or the whole pick is rejected.
    If currentSelectedShapes.Any(Function(shape) Not DMPPTLib.iPPTShape.IsShapeWithinGroup(shape, _originalSelectedGroup)) Then
      InvalidateSelection(selection, SelectionState.OutsideOriginalSelection, False)
      Return False
    End If

    Return True
  End Function

  'This depends on:
  ' -LinkGroup being able to handle allowing only grouped and ungrouped shapes together
  ' -Logo being able to handle allowing only pictures and autoshapes together
  Protected Overrides Function GetShapesFromShapeSelection(ByVal selection As PowerPoint.Selection) As List(Of PowerPoint.Shape)
    Dim childShapesInShapeRange As PowerPoint.ShapeRange = DMPPTLib.SafePPTCalls.TryGetSelectedChildShapeRange(selection)
    If childShapesInShapeRange Is Nothing Then
      Return MyBase.GetShapesFromShapeSelection(selection)
    End If

    ' A child-range result whose Child is msoFalse is marked broken, so validation reports
    ' PastedChildShapeSelected.
    If childShapesInShapeRange.Child = MsoTriState.msoFalse Then
      _isBrokenChildShapeSelected = True
    End If

    Return New List(Of PowerPoint.Shape)(childShapesInShapeRange.Shapes)
  End Function

  Protected Overrides Function GetShapesFromTextSelection(ByVal selection As PowerPoint.Selection) As List(Of PowerPoint.Shape)
    Dim shapeWithTextSelection = DMPPTLib.iPPTShape.GetShapeWithSelectedTextRange(True)
    If shapeWithTextSelection Is Nothing Then
      Return MyBase.GetShapesFromTextSelection(selection)
    End If

    If shapeWithTextSelection.Child = MsoTriState.msoFalse Then
      _isBrokenChildShapeSelected = True
    End If

    Return New List(Of PowerPoint.Shape)(New PowerPoint.Shape() {shapeWithTextSelection})
  End Function

  Protected Overrides Function IsShapeUsable(shape As PowerPoint.Shape) As Boolean
    If _isBrokenChildShapeSelected Then
      Return False
    End If

    ' A child shape's usability is judged by its parent group. A child with no readable parent
    ' group is unusable.
    If shape.Child = MsoTriState.msoTrue Then
      Dim parentGroup As PowerPoint.Shape = DMPPTLib.SafePPTCalls.TryGetParentGroupOfShape(shape)
      If parentGroup Is Nothing Then
        Return False
      End If
      Return MyBase.IsShapeUsable(parentGroup)
    End If

    Return MyBase.IsShapeUsable(shape)
  End Function

  Protected Overrides Function GetStateOfUnusableShape() As SelectionState
    If _isBrokenChildShapeSelected Then
      Return SelectionState.PastedChildShapeSelected
    Else
      Return MyBase.GetStateOfUnusableShape()
    End If
  End Function
#End Region

End Class

''' <summary>
''' Several shapes are accepted whether grouped or not. A single shape is accepted only when it is a
''' group.
''' </summary>
Public Class PowerPointGroupedOrUngroupedMultiShapeSelectionModel
  Inherits PowerPointSelectionModel

#Region "Constructor"
  Public Sub New(application As PowerPoint.Application)
    MyBase.New(application, Nothing, True, False, PowerPointOriginalSelectionBehavior.IgnoreRelationToOriginalSelection)
  End Sub
#End Region

#Region "Selection Logic"
  Protected Overrides Function IsCurrentSelectionValid(ByVal currentSelectedShapes As List(Of PowerPoint.Shape), selection As PowerPoint.Selection) As Boolean
    If Not MyBase.IsCurrentSelectionValid(currentSelectedShapes, selection) Then
      Return False
    End If

    ' One rectangle gives SingleSelected, one group passes, and two rectangles pass.
    If currentSelectedShapes.Count = 1 AndAlso currentSelectedShapes.Item(0).Type <> MsoShapeType.msoGroup Then
      InvalidateSelection(selection, SelectionState.SingleSelected, False)
      Return False
    End If

    Return True
  End Function
#End Region
End Class
End Namespace
