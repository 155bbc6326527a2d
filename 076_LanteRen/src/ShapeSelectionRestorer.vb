' Three LinkedItemContextRestorer subclasses each keep a Word selection captured at construction
' and select it again in OnDispose: a floating shape range, a range around inline shapes, or a
' plain text range. The inline variant widens its range by one character on each side that is not
' at a story edge, then narrows it back before selecting.
Imports Microsoft.Office.Interop

Public Class ShapeSelectionRestorer
    Inherits LinkedItemContextRestorer

    Private _originalShapeRange As Word.ShapeRange

    Public Sub New(selectedShapeRange As Word.ShapeRange)
        MyBase.New()
        _originalShapeRange = selectedShapeRange
    End Sub

    Protected Overrides Sub OnDispose()
        Dim sp As Word.Shapes = _originalShapeRange.Parent.Document.Shapes

        _originalShapeRange.Select()

        ' Replace False adds the last shape in the document's Shapes collection to the selection
        ' just restored.
        sp.Range(sp.Count).Select(False)
    End Sub
End Class

Public Class InlineShapeSelectionRestorer
    Inherits LinkedItemContextRestorer

    Private _originalSelectionRange As Word.Range
    Private _isAtStoryStart As Boolean
    Private _isAtStoryEnd As Boolean

    Public Sub New(selectedRange As Word.Range)
        _originalSelectionRange = selectedRange
        ' The story-edge flags are set before resizing because GetResizedRange and ResetRangeSize
        ' read them.
        _isAtStoryStart = selectedRange.Start = 0
        _isAtStoryEnd = selectedRange.End = selectedRange.StoryLength
        ' A selection of 10 to 11 in mid-story becomes 9 to 12; a start at 0 stays 0.
        _originalSelectionRange = GetResizedRange(selectedRange)
    End Sub

    Private Function GetResizedRange(selectedRange As Word.Range) As Word.Range
        Dim selectionStart As Integer = selectedRange.Start
        Dim selectionEnd As Integer = selectedRange.End
        Dim resizedSelectionStart As Integer = If(_isAtStoryStart, selectionStart, selectionStart - 1)
        Dim resizedSelectionEnd As Integer = If(_isAtStoryEnd, selectionEnd, selectionEnd + 1)
        Return selectedRange.Document.Range(resizedSelectionStart, resizedSelectionEnd)
    End Function

    Private Sub ResetRangeSize(resizedRange As Word.Range)
        Dim rangeStart As Integer = resizedRange.Start
        Dim rangeEnd As Integer = resizedRange.End
        Dim resetRangeStart As Integer = If(_isAtStoryStart, rangeStart, rangeStart + 1)
        Dim resetRangeEnd As Integer = If(_isAtStoryEnd, rangeEnd, rangeEnd - 1)
        ' SetRange changes the stored range in place, so 9 to 12 returns to 10 to 11 before
        ' OnDispose selects it.
        resizedRange.SetRange(resetRangeStart, resetRangeEnd)
    End Sub

    Protected Overrides Sub OnDispose()
        ResetRangeSize(_originalSelectionRange)
        _originalSelectionRange.Select()
    End Sub
End Class

Public Class TextRangeSelectionRestorer
    Inherits LinkedItemContextRestorer

    Private _originalSelectionRange As Word.Range

    Public Sub New(selectedRange As Word.Range)
        _originalSelectionRange = selectedRange
    End Sub

    Protected Overrides Sub OnDispose()
        _originalSelectionRange.Select()
    End Sub
End Class
