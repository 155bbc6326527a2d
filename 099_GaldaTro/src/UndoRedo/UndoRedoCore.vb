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

#Region "Stacks"
    Private ReadOnly _handlers As New Dictionary(Of String, Object)
    Private _undoCellMax As Integer = 10000

    ''' <summary>
    ''' A product's undo handler, kept by its code name (the last one given for a name counts).
    ''' </summary>
    Public Sub Subscribe(dmProductCodeName As String, undoRedoIF As Object)
        _handlers(dmProductCodeName) = undoRedoIF
    End Sub

    Private Shared ReadOnly Property UndoStack As Collection
        Get
            If mDOM.UndoStack Is Nothing Then mDOM.UndoStack = New Collection
            Return mDOM.UndoStack
        End Get
    End Property

    Private Shared ReadOnly Property RedoStack As Collection
        Get
            If mDOM.RedoStack Is Nothing Then mDOM.RedoStack = New Collection
            Return mDOM.RedoStack
        End Get
    End Property

    ''' <summary>
    ''' Puts a unit on top of the undo stack (at most GcUndoMax are kept, the oldest goes first);
    ''' a new change (vClearRedo) ends what could be redone.
    ''' </summary>
    Friend Sub AddUndoUnit(vUnit As cUndoRedoUnit, vClearRedo As Boolean)
        UndoStack.Add(vUnit)
        If UndoStack.Count > GcUndoMax Then UndoStack.Remove(1)
        If vClearRedo Then ClearRedoStack()
    End Sub

    ''' <summary>
    ''' Records the range's cells as they are now (what vFlags name; Default: contents, number
    ''' formats and colours) as one undo unit named after the change. A range of more cells than
    ''' the undo cell maximum is not recorded, and what could be undone before is dropped.
    ''' </summary>
    Public Sub CaptureGenericUndo(vRange As Microsoft.Office.Interop.Excel.Range, vUndoRedoDisplayName As String, vFlags As iUndoRedo.dmCaptureFlagType)
        Try
            If vRange Is Nothing Then Return
            If vRange.Count > _undoCellMax Then
                ClearStacks()
                Return
            End If
            Dim unit As New cUndoRedoUnit With {
                .DMClientAppName = SidebarOperationStartLCase,
                .UndoText = "&Undo " & vUndoRedoDisplayName & " (ALVATEC)",
                .RedoText = "&Redo " & vUndoRedoDisplayName & " (ALVATEC)"}
            unit.Capture(vRange, vFlags)
            AddUndoUnit(unit, True)
            _undoText = unit.UndoText
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records the selected cells before a change that keeps the caption of the last one.
    ''' </summary>
    Public Sub CaptureTransparentUndo()
        Dim selectedRange = TryCast(mDOM.HostApp?.Selection, Microsoft.Office.Interop.Excel.Range)
        If selectedRange IsNot Nothing Then CaptureGenericUndo(selectedRange, "", iUndoRedo.dmCaptureFlagType.Default_Renamed)
        _undoText = If(UndoStack.Count > 1, CType(UndoStack(UndoStack.Count - 1), cUndoRedoUnit).UndoText, _undoText)
    End Sub

    Public Sub SetGenericUndo()
        SetGenericUndoWithInfo()
    End Sub

    ''' <summary>
    ''' Notes on the last unit the workbook it is for and what its product needs to undo it.
    ''' </summary>
    Public Sub SetGenericUndoWithInfo(Optional vWkbName As String = "", Optional vInfo As Object = Nothing)
        If UndoStack.Count = 0 Then Return
        Dim unit = CType(UndoStack(UndoStack.Count), cUndoRedoUnit)
        unit.WkbName = If(vWkbName = "", mDOM.HostApp?.ActiveWorkbook?.Name, vWkbName)
        unit.Info = vInfo
    End Sub

    ''' <summary>
    ''' Whether there is something to undo; rUndoCaption gets its caption.
    ''' </summary>
    Public Function DMUndoSet(Optional ByRef rUndoCaption As String = "") As Boolean
        If UndoStack.Count = 0 Then Return False
        rUndoCaption = CType(UndoStack(UndoStack.Count), cUndoRedoUnit).UndoText
        Return True
    End Function

    Public Function DMRedoSet(Optional ByRef rRedoCaption As String = "") As Boolean
        If RedoStack.Count = 0 Then Return False
        rRedoCaption = CType(RedoStack(RedoStack.Count), cUndoRedoUnit).RedoText
        Return True
    End Function

    Public Sub ClearUndoStack()
        mDOM.UndoStack = New Collection
    End Sub

    Public Sub ClearRedoStack()
        mDOM.RedoStack = New Collection
    End Sub

    Public Sub ClearStacks()
        ClearUndoStack()
        ClearRedoStack()
    End Sub

    ''' <summary>
    ''' Undoes the last unit; it can be redone then. A failure shows why nothing changed.
    ''' </summary>
    Public Sub DMUndo()
        If UndoStack.Count = 0 Then Return
        Dim unit = CType(UndoStack(UndoStack.Count), cUndoRedoUnit)
        UndoStack.Remove(UndoStack.Count)
        Try
            unit.Undo()
            RedoStack.Add(unit)
        Catch ex As Exception
            LogErrorWithPartialStackTrace("DMUndo", ex, 4)
            UnableUndoRedoShowErrorMessage()
        End Try
    End Sub

    Public Sub DMRedo()
        If RedoStack.Count = 0 Then Return
        Dim unit = CType(RedoStack(RedoStack.Count), cUndoRedoUnit)
        RedoStack.Remove(RedoStack.Count)
        Try
            unit.Redo()
            UndoStack.Add(unit)
        Catch ex As Exception
            LogErrorWithPartialStackTrace("DMRedo", ex, 4)
            UnableUndoRedoShowErrorMessage()
        End Try
    End Sub

    ''' <summary>
    ''' The most cells a change may have to be recorded; a number given sets it. Gives the maximum.
    ''' </summary>
    Public Function SetUndoCellMax(Optional vUndoCellMax As Object = Nothing) As Integer
        If vUndoCellMax IsNot Nothing AndAlso IsNumeric(vUndoCellMax) Then _undoCellMax = CInt(vUndoCellMax)
        Return _undoCellMax
    End Function
#End Region
End Class
End Namespace
