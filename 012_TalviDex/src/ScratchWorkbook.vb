' Creates a hidden workbook with gridlines off, hands it out through Workbook, and closes it
' unsaved when the object is disposed. Excel events and alerts are switched off through a saved
' state object around each step. Every COM object it takes is released in a Finally block, so a
' failure part way through still lets go of it.
Imports EvtaTra
Imports EvtaTra.Utilities
Imports DMUtilities

Public Class ScratchWorkbook
    Inherits DisposableBase

    Private _scratchWorkbook As Microsoft.Office.Interop.Excel.Workbook


    Public Sub New()

        Dim lXLState As GaldaTro.iXLState

        Dim lWindows As Microsoft.Office.Interop.Excel.Windows
        Dim lWindow As Microsoft.Office.Interop.Excel.Window

        Try

            lXLState = New GaldaTro.iXLState
            lXLState.SaveState(GaldaTro.iXLState.dmSaveFlags.xlsaveTurnOffEvents Or GaldaTro.iXLState.dmSaveFlags.xlsaveTurnOffAlerts)
            _scratchWorkbook = oDMXLLib.iWorkbook().NoEventsAddWkb()

            lWindows = _scratchWorkbook.Windows
            lWindow = lWindows.Item(1)
            lWindow.DisplayGridlines = False
            lWindow.Visible = False

        Catch ex As Exception
            Logger.LogError(ex.Message)
        Finally
            ComObjectReleaser.ReleaseIfNotNull(lWindow)
            ComObjectReleaser.ReleaseIfNotNull(lWindows)
            lWindow = Nothing
            lWindows = Nothing
            DisposeXLState(lXLState)
        End Try
    End Sub

    Public Function Workbook() As Microsoft.Office.Interop.Excel.Workbook
        Return _scratchWorkbook
    End Function

    Protected Overrides Sub OnDispose()
        Dim lXLState As New GaldaTro.iXLState

        Try
            lXLState.SaveState(GaldaTro.iXLState.dmSaveFlags.xlsaveTurnOffEvents)
            ' Marking it saved and closing with False means no prompt and nothing written. If the
            ' constructor failed, the field is Nothing, and the error here is logged instead of
            ' thrown.
            _scratchWorkbook.Saved = True
            _scratchWorkbook.Close(False)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        Finally
            ComObjectReleaser.ReleaseIfNotNull(_scratchWorkbook)
            _scratchWorkbook = Nothing
            DisposeXLState(lXLState)
        End Try
    End Sub

    Private Sub DisposeXLState(vXLState As GaldaTro.iXLState)

        Try
            ' Exceptions are logged, not thrown, so this can run inside the Finally blocks without
            ' hiding the first error.
            vXLState.Dispose()
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub
End Class
