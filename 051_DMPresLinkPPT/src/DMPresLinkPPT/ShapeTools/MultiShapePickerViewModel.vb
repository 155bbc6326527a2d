' Supplies the dialog text for a shape picker that accepts several shapes: the window title, a
' note on what is selected, and a corrective message for each invalid selection state. The base
' class raises change notifications for these properties when the shared selection model changes,
' so each getter here just reads the model's current shapes or state. The plural label given to
' the constructor is woven into every message except the two restart warnings.
Imports DMPresLinkPPT.ShapeTools

Namespace DMPresLinkPPT.ShapeTools

''' <summary>
''' Instantiate this class if you need a picker to allow selecting multiple types of shapes
''' </summary>
Public Class MultiShapePickerViewModel
    Inherits ShapePickerViewModel

    ''' <summary>
    ''' Plural label used in the title and messages, for example "Select Shape(s)" when the caller
    ''' passes Nothing.
    ''' </summary>
    Private ReadOnly _descriptionOfShapes As String

    Public Sub New(selectionModel As PowerPointSelectionModel, Optional descriptionOfShapes As String = Nothing, Optional selectionPrompt As String = Nothing)
        ' False is passed for the undo warning, so this picker never asks the dialog to show it.
        MyBase.New(selectionModel, selectionPrompt, False)
        _descriptionOfShapes = If(descriptionOfShapes, "Shape(s)")
    End Sub

    Public Overrides ReadOnly Property WindowTitle As String
        Get
            Return $"Select {_descriptionOfShapes}"
        End Get
    End Property

    Public Overrides ReadOnly Property ValidSelectionFeedback As String
        Get
            ' A missing list or a count of zero yields Nothing. With three shapes and the label
            ' "Charts" the result is "3 Charts Selected". With one shape named Box 1 it is the
            ' quoted name followed by "Selected".
            Return If(
                SelectionModel.SelectedShapes?.Count,
                If(SelectionModel.SelectedShapes.Count > 1,
                    $"{SelectionModel.SelectedShapes?.Count} {_descriptionOfShapes} Selected",
                    $"""{SelectionModel.SelectedShapes(0)?.Name}"" Selected"),
                Nothing)
        End Get
    End Property

    Public Overrides ReadOnly Property InvalidSelectionFeedback As String
        Get
            ' Any state not listed here, including ValidSelection, falls to Case Else and yields
            ' Nothing, so no corrective text is shown.
            Select Case SelectionModel.CurrentState
                Case PowerPointSelectionModel.SelectionState.NoneSelected
                    Return $"Please select {_descriptionOfShapes} in the active slide"

                Case PowerPointSelectionModel.SelectionState.BrokenShapeSelected
                    Return "A previous undo operation was detected on this selection and will prevent this tool from running successfully. Please restart PowerPoint and try again."

                Case PowerPointSelectionModel.SelectionState.PastedChildShapeSelected
                    Return "Contoso has detected an issue with the selected grouped shape. Please save your work and restart PowerPoint and try again."

                ' A single shape is an invalid state for this picker, so the message asks for more
                ' than one.
                Case PowerPointSelectionModel.SelectionState.SingleSelected
                    Return $"Please select multiple {_descriptionOfShapes}"

                Case PowerPointSelectionModel.SelectionState.InOriginalSelection
                    Return $"Please select {_descriptionOfShapes} not in the original selection"

                Case PowerPointSelectionModel.SelectionState.OutsideOriginalSelection
                    Return $"Please select {_descriptionOfShapes} in the original selection"

                Case PowerPointSelectionModel.SelectionState.ChangedSlide
                    Return $"Please select {_descriptionOfShapes} in the active slide"

                Case PowerPointSelectionModel.SelectionState.CustomFiltered
                    Return $"Please select only {_descriptionOfShapes}"

                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
End Class

End Namespace
