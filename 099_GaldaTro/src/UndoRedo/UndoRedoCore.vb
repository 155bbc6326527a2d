Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop

Namespace UndoRedo
Partial Public Class UndoRedoCore
    Const GcUndoMax = 100
    Const SidebarOperationStartLCase As String = "sidebar"

#Region "Internal Variables"
    Private _undoText As String
#End Region

#Region "Properties"
    Public Property UndoText As String
        Get
            Return _undoText
        End Get
        Friend Set(value As String)
            _undoText = value
        End Set
    End Property

#End Region

#Region "Workbook Events"

    ''' <summary>
    ''' Records one undo unit for a batch of comment edits. An empty list records nothing and leaves
    ''' UndoText unchanged; failures are logged, not raised.
    ''' </summary>
    Public Sub CaptureCommentUndo(comments As List(Of Object), undoRedoDisplayName As String)
        Try
            If comments.Count = 0 Then
                Return
            End If

            Dim undoCommentData = New cUndoRedoUnit
            With undoCommentData
                .DMClientAppName = "Comment"
                .CaptureCommentUndoInfo(comments)
                ' The leading & marks the menu access key, giving captions such as "&Undo Edit
                ' Comment (ALVATEC)".
                .UndoText = "&Undo " & undoRedoDisplayName & " (ALVATEC)"
                .RedoText = "&Redo " & undoRedoDisplayName & " (ALVATEC)"
                Me.AddUndoUnit(undoCommentData, True)
                ' UndoText mirrors the caption of the most recently added unit.
                _undoText = .UndoText
            End With

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Friend Overridable Sub UnableUndoRedoShowErrorMessage()
        DMVBLibB.iScreen.DMMsgBox(, "UNABLE TO REDO" & vbCr & vbCr &
                     "Redo encountered an unexpected inconsistency.  No change was made.", MsgBoxStyle.Exclamation, "Microsoft Excel")
    End Sub

    Friend Overridable Sub LogErrorWithPartialStackTrace(caller As String, ex As Exception, level As Integer)
        Logger.LogErrorWithPartialStackTrace(caller, ex, level)
    End Sub

    Friend Overridable Sub LogError(ex As Exception)
        Logger.LogError(ex)
    End Sub


    ''' <summary>
    ''' Two sort passes over the same array, by character index first and then by cell index.
    ''' </summary>
    Friend Overridable Sub BinarySort(vInfo As Object)
        oDMVBLib.iSort.DMBinSort(vInfo,
                               cUndoRedoUnit.iUndoSortDefinedNamesByCharIndex)

        oDMVBLib.iSort.DMBinSort(vInfo,
                              cUndoRedoUnit.iUndoSortDefinedNamesByCellIndex)
    End Sub

#End Region
End Class
End Namespace
