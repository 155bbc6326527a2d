' Wraps Word object-model lookups that can throw, such as no active document, no table or an index
' out of range. Each one returns Nothing instead of raising. DebuggerStepThrough keeps the
' debugger from stopping inside them. The container-name functions in mWordLib build on
' TryGetContainer.
Imports EvtaTra.Utilities
Imports Word = Microsoft.Office.Interop.Word

Public Class SafeWordCalls
    <DebuggerStepThrough>
    Public Shared Function TryGetActiveDocument() As Word.Document
        Try
            Return mDOM.HostApp.ActiveDocument
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetContainer(Optional document As Word.Document = Nothing) As Object
        Try
            ' With no document given and none active, document stays Nothing. Reading Container
            ' then throws, and the Catch turns that into Nothing.
            If document Is Nothing Then
                document = TryGetActiveDocument()
            End If
            Return document.Container
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetFirstSelectedTable(Optional sel As Word.Selection = Nothing) As Word.Table
        Try
            If sel Is Nothing Then
                sel = mDOM.HostApp.Selection
            End If
            ' Word collections are 1-based, so index 1 is the first table. A selection with no
            ' table throws and yields Nothing.
            Return sel.Tables(1)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetFirstCell(range As Word.Range) As Word.Cell
        Try
            Return range.Cells(1)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetTable(range As Word.Range, index As Integer) As Word.Table
        Try
            Return range.Tables(index)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough>
    Public Shared Function TryGetFrame(range As Word.Range, index As Integer) As Word.Frame
        Try
            ' An empty Frames collection is logged at debug level and skipped. A nonzero count
            ' with an index beyond it still throws, and the Catch logs it as a warning.
            If range.Frames.Count = 0 Then
                Logger.LogDebug("Index was out of bounds " & index, 4)
                Return Nothing
            Else
                Return range.Frames(index)
            End If
        Catch ex As Exception
            Logger.LogWarning("Failed to get frame from range with index " & index, ex, 4)
            Return Nothing
        End Try
    End Function
End Class
