' Entry point for the stack tool. It checks the selection, builds the sorter, stacker, aligner,
' view model and view for the chosen direction, and shows the view modally. Any exception along
' the way is logged, and no view is shown.
Imports System.Collections.Generic
Imports Microsoft.Office.Interop.PowerPoint
Imports BrataRex
Imports DMPresLinkPPT.ShapeTools.AlignShapes
Imports DMPPTLib
Imports BelreVo.Utilities.Atlas

Namespace DMPresLinkPPT.ShapeTools.StackShapes
    Public Module StackShapesViewLauncher
        Public Sub Launch(direction As StackDirection)
            Try
                Dim ShapesArray As Shape() = GetSelectedShapesOrNull()
                If ShapesArray Is Nothing Then Exit Sub

                Dim view = CreateView(ShapesArray, direction)
                view.Show(EvtaTra.Models.FormShowConstants.Modal)

            Catch ex As Exception
                EvtaTra.Utilities.Logger.LogError(ex)
            End Try
        End Sub

        Private Function GetSelectedShapesOrNull() As Shape()
            Dim ret As Integer = mPPTDLL.Begin(True)

            ' A positive code from Begin means the tool cannot start; its message is looked up and
            ' shown, and no view opens.
            If ret > 0 Then
                DMVBLibB.iScreen.DMMsgBox("", mPL.LocateResultMsg(ret, 0, False, "", "", False, "", -1, False, False, False, "", False) & ".", MsgBoxStyle.OkOnly, mConst.dmPlainCaption(), Nothing, 0)
                Return Nothing
            End If

            Dim selection = SafePPTCalls.TryGetSelectedShapeRange(Nothing)?.Shapes()
            ' A missing shape range gives Nothing through ?., and it is refused with a message, as
            ' is a selection of fewer than two shapes; this matches the view model constructor's
            ' own limit.
            If selection Is Nothing OrElse selection.Count < 2 Then
                DMVBLibB.iScreen.DMMsgBox("", "You must select at least 2 shapes before using the 'Stack Shapes' tool.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption(), Nothing, 0)
                Return Nothing
            End If

            Return selection
        End Function

        Private Function CreateView(selectedShapes As IReadOnlyCollection(Of Shape), direction As StackDirection) As StackShapesView
            Return New StackShapesView(
                New StackShapesViewModel(
                    New ShapesStacker(New ShapesSorter()),
                    New ShapesAligner(),
                    selectedShapes,
                    direction))
        End Function
    End Module
End Namespace
