' Opens PowerPoint's Selection Pane for the object's lifetime if it was closed, and closes it
' again on dispose. ExecuteMso toggles the pane, so _selectionPaneOpened records whether this
' instance opened it. OnDispose toggles only in that case, leaving a pane the user already had
' open untouched.
Imports EvtaTra
Imports EvtaTra.Utilities

Namespace DMPPTLib
Public Class SelectionPaneVisibilityRestorer
    Inherits DisposableBase
    Private Const SelectionPaneMsoId As String = "SelectionPane"
    Private _selectionPaneOpened As Boolean = False


    Public Sub New()
        Try
            Dim isSelectionPaneOpened = HostApp.CommandBars.GetPressedMso(SelectionPaneMsoId)
            If Not isSelectionPaneOpened Then
                ' it's helpful for managing shape hierarchies to have the slide selection view opened
                HostApp.CommandBars.ExecuteMso(SelectionPaneMsoId)
                _selectionPaneOpened = True
            End If
        Catch ex As Exception
            Logger.LogError(ex)
            ' Failures reach the caller after logging, so no instance is created.
            Throw
        End Try
    End Sub

#Region "DisposableBase Overrides"

    Protected Overrides Sub OnDispose()
        Try
            If _selectionPaneOpened Then
                ' close the selection pane if it was opened here
                HostApp.CommandBars.ExecuteMso(SelectionPaneMsoId)
                _selectionPaneOpened = False
            End If
        Catch ex As Exception
            Logger.LogError("Failed to restore original Selection Pane visibility", ex)
        End Try
    End Sub

#End Region
End Class
End Namespace
