Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop

Namespace DMPPTLib
''' <summary>
''' Used to restore the empty temporary empty placeholders after the deck has been published.
''' The text of these placeholders is never saved on PowerPoint so they were adding "click here to add text"
''' to the final published decks.
''' </summary>
''' <remarks></remarks>
Partial Public Class EmptyPlaceholderRestorer
    Inherits EvtaTra.DisposableBase

    ''' <summary>
    ''' Starts as an empty list, so the field is not Nothing if GetEmptyPlaceholder throws.
    ''' </summary>
    Private _emptyPlaceholders As IList(Of PowerPoint.Shape) = New List(Of PowerPoint.Shape)

    ''' <summary>
    ''' Constructor which takes all the empty placeholders and stores them in a class level variable.
    ''' An empty placeholder is defined as a placeholder with blank text.
    ''' </summary>
    ''' <param name="vSlide">The slide that contains the empty placeholders that will get disposed.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal vSlide As PowerPoint.Slide)
        Try

            ' The list is filled before AdjustForEmptyPlaceholdersIfNeeded runs.
            _emptyPlaceholders = GetEmptyPlaceholder(vSlide)
            AdjustForEmptyPlaceholdersIfNeeded(True)
        Catch ex As Exception
            ' Errors are logged and not rethrown, so construction always succeeds.
            Call Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The slide's placeholders whose text is blank.
    ''' </summary>
    Private Shared Function GetEmptyPlaceholder(ByVal vSlide As PowerPoint.Slide) As IList(Of PowerPoint.Shape)
        Dim result As New List(Of PowerPoint.Shape)
        For Each shape As PowerPoint.Shape In vSlide.Shapes.Placeholders
            If shape.HasTextFrame = Microsoft.Office.Core.MsoTriState.msoTrue AndAlso String.IsNullOrWhiteSpace(shape.TextFrame.TextRange.Text) Then result.Add(shape)
        Next
        Return result
    End Function

    ''' <summary>
    ''' While the deck is published, each empty placeholder holds a space, so it keeps no "click
    ''' here to add text" prompt; afterwards it is emptied again.
    ''' </summary>
    Private Sub AdjustForEmptyPlaceholdersIfNeeded(ByVal vHoldSpace As Boolean)
        For Each shape In _emptyPlaceholders
            shape.TextFrame.TextRange.Text = If(vHoldSpace, " ", "")
        Next
    End Sub

    Protected Overrides Sub OnDispose()
        Try
            AdjustForEmptyPlaceholdersIfNeeded(False)
        Catch ex As Exception
            Call Logger.LogError(ex)
        End Try
    End Sub
End Class
End Namespace
