' Captures the current shape selection on construction and reselects it on dispose. For shape or
' text selections it keeps the selected ShapeRange, or the child range when the selection is
' inside a group. Any other selection type stores Nothing, which makes OnDispose a no-op.
Imports EvtaTra
Imports EvtaTra.Utilities
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Namespace DMPPTLib
Public Class ShapeSelectionRestorer
    Inherits DisposableBase

    Private _originalShapeRange As PowerPoint.ShapeRange

    Public Sub New()
        ' Reads the active window's selection outside the try, so a missing window raises its
        ' error directly to the caller.
        Me.New(HostApp.ActiveWindow.Selection)
    End Sub

    Public Sub New(ByVal selection As PowerPoint.Selection)
        Try
            _originalShapeRange = GetOriginalShapeRange(selection)
        Catch ex As Exception
            Logger.LogError("Failed to get the current shape selection", ex)
            Throw
        End Try
    End Sub

    Private Shared Function GetOriginalShapeRange(ByVal selection As PowerPoint.Selection) _
        As PowerPoint.ShapeRange

        ' A text selection is recorded as its containing shapes, so disposal reselects the shape
        ' rather than the text cursor.
        If selection.Type = PowerPoint.PpSelectionType.ppSelectionShapes _
           Or selection.Type = PowerPoint.PpSelectionType.ppSelectionText Then

            Dim shapeRange = selection.ShapeRange


            If shapeRange IsNot Nothing AndAlso _
               shapeRange.Type = MsoShapeType.msoGroup AndAlso selection.HasChildShapeRange Then
                Return selection.ChildShapeRange
            Else
                Return shapeRange
            End If

        Else
            Return Nothing
        End If

    End Function

#Region "DisposableBase Overrides"

    Protected Overrides Sub OnDispose()
        If _originalShapeRange IsNot Nothing Then
            Try
                ' msoTrue replaces the current selection instead of adding to it. The field is
                ' cleared afterwards, so a second dispose does nothing.
                _originalShapeRange.Select(MsoTriState.msoTrue)
            Catch ex As Exception
                Logger.LogError("Error while attempting to re-select original selection", ex)
            End Try
            _originalShapeRange = Nothing
        End If
    End Sub

#End Region
End Class
End Namespace
