' Swaps two selected PowerPoint shapes by their top-left corners, by their centers, or by corner
' plus size. SwapByAction checks that exactly two shapes are given, then runs the chosen Friend
' swap inside one undo entry named after the action. The same action name also labels the error
' message shown when the selection is wrong. Any exception is logged and the user sees a generic
' failure message.
Imports DMPresLinkPPT.ShapeTools.SwapShapes.Models
Imports EvtaTra.Utilities
Imports DMVBLibB
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports ShapeRange = Microsoft.Office.Interop.PowerPoint.ShapeRange

Namespace DMPresLinkPPT.ShapeTools.SwapShapes
Public Module ShapesSwapper
    ''' <summary>
    ''' Swaps the two that are selected, doesn't matter which one was selected first.
    ''' </summary>
    ''' <param name="action">The action to use. Can either be Top and Left position, or Center Position</param>
    ''' <param name="shapes">The shapes that are selected, hopefully a collection of just 2</param>
    ''' <remarks></remarks>
    Public Sub SwapByAction(action As SwapAction, shapes As ShapeRange)

        Try

            Dim tmpActionName As String = GetActionNameByAction(action)
            ' The selection is checked before BeginUndo, so a wrong selection opens no undo entry.
            If shapes Is Nothing OrElse shapes.Count <> 2 Then
                DisplaySwapErrorMessage(tmpActionName)
                Return
            End If

            ' EndUndo sits in the Finally block, so the undo entry is always closed, even when a
            ' swap throws part way through.
            mDOM.oDMPPTLib.iPres.BeginUndo()
            Try

            Select Case action
                Case SwapAction.TopAndLeftPosition
                    ' ShapeRange indexing is 1-based, so items 1 and 2 are the two selected
                    ' shapes. Selection order does not matter, because each swap is symmetric.
                    SwapTopAndLeftPosition(CType(shapes(1), Shape), CType(shapes(2), Shape))
                Case SwapAction.CenterPosition
                    SwapCenterPositions(CType(shapes(1), Shape), CType(shapes(2), Shape))
                Case SwapAction.PositionAndSize
                    SwapPositionAndSize(CType(shapes(1), Shape), CType(shapes(2), Shape))
            End Select

            Finally
                mDOM.oDMPPTLib.iPres.EndUndo(tmpActionName)
            End Try
        Catch ex As Exception
            Logger.LogError(ex)
            iScreen.DMMsgBox(String.Empty, "Unable to swap shapes.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
        End Try
    End Sub

    Friend Sub SwapTopAndLeftPosition(firstShape As Shape, secondShape As Shape)
        If firstShape Is Nothing Then Throw New ArgumentNullException("firstShape")
        If secondShape Is Nothing Then Throw New ArgumentNullException("secondShape")

        '** Capture required Shape values.
        Dim firstTop As Single = firstShape.Top
        Dim firstLeft As Single = firstShape.Left

        Dim secondTop As Single = secondShape.Top
        Dim secondLeft As Single = secondShape.Left

        '** Swap the positions.
        firstShape.Top = secondTop
        firstShape.Left = secondLeft

        secondShape.Top = firstTop
        secondShape.Left = firstLeft
    End Sub

    ''' <summary>
    ''' All four centers are read before anything moves. Reading a center after its shape had moved
    ''' would return the new position. Each shape keeps its own size and is placed so that its
    ''' center lands on the other shape's old center.
    ''' </summary>
    Friend Sub SwapCenterPositions(firstShape As Shape, secondShape As Shape)
        If firstShape Is Nothing Then Throw New ArgumentNullException("firstShape")
        If secondShape Is Nothing Then Throw New ArgumentNullException("secondShape")

        '** Capture needed Shape values.
        Dim firstCenterX As Single = firstShape.GetShapeCenterXCoordinate
        Dim firstCenterY As Single = firstShape.GetShapeCenterYCoordinate

        Dim secondCenterX As Single = secondShape.GetShapeCenterXCoordinate
        Dim secondCenterY As Single = secondShape.GetShapeCenterYCoordinate

        '** Swap the positions.
        firstShape.Top = secondCenterY - (firstShape.Height / 2)
        firstShape.Left = secondCenterX - (firstShape.Width / 2)

        secondShape.Top = firstCenterY - (secondShape.Height / 2)
        secondShape.Left = firstCenterX - (secondShape.Width / 2)
    End Sub

    ''' <summary>
    ''' The top-left corners are swapped first and the sizes second. Each shape therefore keeps its
    ''' new top-left corner and grows or shrinks from there, so the centers do not exchange.
    ''' </summary>
    Friend Sub SwapPositionAndSize(firstShape As Shape, secondShape As Shape)
        SwapTopAndLeftPosition(firstShape, secondShape)

        '** Capture required Shape values.
        Dim firstHeight As Single = firstShape.Height
        Dim firstWidth As Single = firstShape.Width

        Dim secondHeight As Single = secondShape.Height
        Dim secondWidth As Single = secondShape.Width

        '** Swap the sizes
        '** All shapes might not be resizable.
        firstShape.LockAspectRatio = MsoTriState.msoFalse
        secondShape.LockAspectRatio = MsoTriState.msoFalse

        firstShape.Height = secondHeight
        firstShape.Width = secondWidth

        secondShape.Height = firstHeight
        secondShape.Width = firstWidth
    End Sub

    Private Sub DisplaySwapErrorMessage(actionName As String)
        Dim tmpMsg As String = String.Format("You must only select 2 shapes before using the '{0}' tool.", actionName)

        iScreen.DMMsgBox(String.Empty, tmpMsg, MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
    End Sub

    ''' <summary>
    ''' An unknown action gives an empty name, which then appears as '' in the error text and as the
    ''' undo entry label.
    ''' </summary>
    Private Function GetActionNameByAction(swapAction As SwapAction) As String
        Select Case swapAction
            Case SwapAction.TopAndLeftPosition
                Return "Swap Top and Left Position"
            Case SwapAction.CenterPosition
                Return "Swap Center Position Tool"
            Case SwapAction.PositionAndSize
                Return "Swap Position and Size"
            Case Else
                Return String.Empty
        End Select
    End Function
End Module
End Namespace
