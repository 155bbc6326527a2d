Imports EvtaTra.Utilities
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
''' <summary>
''' Class for the ninja lines used in moving shapes to the grid.
''' </summary>
Friend MustInherit Class PowerPointNinjaLines
    Implements IDisposable
    ''' <summary>
    ''' Both lines are short marker shapes added to the slide; Dispose deletes them, so an instance
    ''' must be disposed once formatting ends.
    ''' </summary>
    Protected FirstNinjaLine As Shape
    Protected SecondNinjaLine As Shape
    Protected DistributeOrientation As MsoDistributeCmd
    Private _haveDisposed As Boolean

    ''' <summary>
    ''' Moves shape inside the ninja lines.
    ''' </summary>
    ''' <param name="shape">The ppt shape</param>
    Friend MustOverride Sub MoveShapeInsideNinjaLines(ByVal shape As Shape)

    ''' <summary>
    ''' Arranges the shapes on the grid based on the ninja lines.
    ''' </summary>
    Friend Sub DistributeSelectedShapesInNinjaLines()
        ' msoFalse adds the lines to the current selection instead of replacing it, so when they
        ' lie outside the shapes Distribute uses them as the fixed outer bounds.
        FirstNinjaLine.Select(MsoTriState.msoFalse)
        SecondNinjaLine.Select(MsoTriState.msoFalse)

        ' The lines remain selected after this call.
        mDOM.HostApp.ActiveWindow.Selection.ShapeRange.Distribute(DistributeOrientation, MsoTriState.msoFalse)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second call does nothing.
        If _haveDisposed Then
            Return
        End If

        ' Each line is deleted in its own Try so a failure on the first still lets the second be
        ' removed.
        Delete()

        FirstNinjaLine = Nothing
        SecondNinjaLine = Nothing
        _haveDisposed = True
    End Sub

    Private Sub Delete()
        Try
            FirstNinjaLine?.Delete()
        Catch ex As Exception
            Logger.LogError("Error while deleting first ninja line", ex)
        End Try
        Try
            SecondNinjaLine?.Delete()
        Catch ex As Exception
            Logger.LogError("Error while deleting second ninja line", ex)
        End Try
    End Sub
End Class


Friend Class HorizontalNinjaLines
    Inherits PowerPointNinjaLines

    ''' <summary>
    ''' Draws the ninja lines where the shapes should fit inside the ninja lines.
    ''' </summary>
    ''' <param name="firstNinjaLinePosition">The first ninja line position</param>
    ''' <param name="secondNinjaLinePosition">The second ninja line position</param>
    ''' <param name="activeSlide">The active slide.</param>
    Public Sub New(ByVal firstNinjaLinePosition As Single, ByVal secondNinjaLinePosition As Single, ByVal activeSlide As Slide)
        ' Lines are 5 points long near the left edge; only their vertical position matters for
        ' vertical distribution.
        Me.FirstNinjaLine = activeSlide.Shapes.AddLine(5.0F, firstNinjaLinePosition, 10.0F, firstNinjaLinePosition)
        Me.SecondNinjaLine = activeSlide.Shapes.AddLine(5.0F, secondNinjaLinePosition, 10.0F, secondNinjaLinePosition)
        Me.DistributeOrientation = MsoDistributeCmd.msoDistributeVertically
    End Sub

    ''' <summary>
    ''' Moves the shape secondarily inside the ninja lines.
    ''' </summary>
    ''' <param name="shape">PowerPoint shape</param>
    Friend Overrides Sub MoveShapeInsideNinjaLines(ByVal shape As Shape)
        Dim newTop As Single = shape.Top
        Dim newBottom As Single = newTop + shape.Height

        ' If the shape top or bottom is outside of the ninja lines, place the shape inside these lines.
        If newTop < FirstNinjaLine.Top OrElse newBottom > SecondNinjaLine.Top Then
            shape.Top = FirstNinjaLine.Top
        End If
    End Sub

End Class

Friend Class VerticalNinjaLines
    Inherits PowerPointNinjaLines

    ''' <summary>
    ''' Draws the vertical ninja lines where the shapes should fit inside the ninja lines.
    ''' </summary>
    ''' <param name="firstNinjaLinePosition">The first ninja line position</param>
    ''' <param name="secondNinjaLinePosition">The second ninja line position</param>
    ''' <param name="activeSlide">The active slide.</param>
    Public Sub New(ByVal firstNinjaLinePosition As Single, ByVal secondNinjaLinePosition As Single, ByVal activeSlide As Slide)
        ' Lines are 5 points tall near the top edge; here the positions are horizontal.
        Me.FirstNinjaLine = activeSlide.Shapes.AddLine(firstNinjaLinePosition, 5.0F, firstNinjaLinePosition, 10.0F)
        Me.SecondNinjaLine = activeSlide.Shapes.AddLine(secondNinjaLinePosition, 5.0F, secondNinjaLinePosition, 10.0F)
        Me.DistributeOrientation = MsoDistributeCmd.msoDistributeHorizontally
    End Sub

    ''' <summary>
    ''' Moves the shape secondarily inside the ninja lines.
    ''' </summary>
    ''' <param name="shape">PowerPoint shape</param>
    Friend Overrides Sub MoveShapeInsideNinjaLines(ByVal shape As Shape)
        ' newTop and newBottom hold the left and right edges here.
        Dim newTop As Single = shape.Left
        Dim newBottom As Single = newTop + shape.Width

        ' If the shape left or right side is outside of the ninja lines, place the shape inside these lines.
        If newTop < FirstNinjaLine.Left OrElse newBottom > SecondNinjaLine.Left Then
            shape.Left = FirstNinjaLine.Left
        End If
    End Sub

End Class
End Namespace
