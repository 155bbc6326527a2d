' Supplies the dialog text for a shape picker that expects exactly one shape: the window title, a
' note confirming the selection, and a corrective message for each invalid selection state. The
' base class raises change notifications for these properties whenever the shared selection model
' changes. Each getter reads the model's current shapes or state on demand. Unlike the multi-shape
' picker, the undo-warning flag is forwarded from the caller to the base class.
Imports DMPresLinkPPT.ShapeTools


Namespace DMPresLinkPPT.ShapeTools

''' <summary>
''' Instantiate this class if you need a picker to allow selecting a single type of shape
''' </summary>
Public Class SingleShapePickerViewModel
    Inherits ShapePickerViewModel

    ''' <summary>
    ''' Singular label used after "a" in the title and messages, so it defaults to "Shape", which
    ''' gives "Select a Shape".
    ''' </summary>
    Private ReadOnly _descriptionOfShape As String
    ''' <summary>
    ''' When True, the valid-selection text also quotes the selected shape's name.
    ''' </summary>
    Private ReadOnly _shouldDisplayNameOfShape As Boolean


    Public Sub New(selectionModel As PowerPointSelectionModel, Optional descriptionOfShape As String = Nothing, Optional selectionPrompt As String = Nothing, Optional shouldDisplayNameOfShape As Boolean = True, Optional showUndoWarningMessage As Boolean = False)
        MyBase.New(selectionModel, selectionPrompt, showUndoWarningMessage)

        _descriptionOfShape = If(descriptionOfShape, "Shape")
        _shouldDisplayNameOfShape = shouldDisplayNameOfShape
    End Sub

    Public Overrides ReadOnly Property WindowTitle As String
        Get
            Return $"Select a {_descriptionOfShape}"
        End Get
    End Property

    Public Overrides ReadOnly Property ValidSelectionFeedback As String
        Get
            ' Only the first shape is read. With the label "Chart" and one shape named Box 1, the
            ' result is "Chart Selected" followed by the quoted name. If the name flag is False,
            ' it is just "Chart Selected". A missing list or a count of zero yields Nothing.
            Return If(
                SelectionModel.SelectedShapes?.Count,
                If(_shouldDisplayNameOfShape,
                    $"{_descriptionOfShape} Selected (""{SelectionModel.SelectedShapes(0)?.Name}"")",
                    $"{_descriptionOfShape} Selected"),
                Nothing)
        End Get
    End Property

    Public Overrides ReadOnly Property InvalidSelectionFeedback As String
        Get
            ' MultipleSelected takes the place of the multi-shape picker's SingleSelected case.
            ' Any state not listed here, such as ValidSelection, returns Nothing.
            Select Case SelectionModel.CurrentState
                Case PowerPointSelectionModel.SelectionState.NoneSelected
                    Return $"Please select a {_descriptionOfShape} in the active slide"

                Case PowerPointSelectionModel.SelectionState.BrokenShapeSelected
                    Return "A previous undo operation was detected on this selection and will prevent this tool from running successfully. Please restart PowerPoint and try again."

                Case PowerPointSelectionModel.SelectionState.PastedChildShapeSelected
                    Return "Contoso has detected an issue with the selected grouped shape. Please save your work and restart PowerPoint and try again."

                Case PowerPointSelectionModel.SelectionState.MultipleSelected
                    Return $"Please select only a single {_descriptionOfShape} in the active slide"

                Case PowerPointSelectionModel.SelectionState.InOriginalSelection
                    Return $"Please select a {_descriptionOfShape} not in the original selection"

                Case PowerPointSelectionModel.SelectionState.OutsideOriginalSelection
                    Return $"Please select a {_descriptionOfShape} in the original selection"

                Case PowerPointSelectionModel.SelectionState.ChangedSlide
                    Return $"Please select a {_descriptionOfShape} in the active slide"

                Case PowerPointSelectionModel.SelectionState.CustomFiltered
                    Return $"Please select a {_descriptionOfShape}"

                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
End Class

End Namespace
