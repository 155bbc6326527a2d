Partial Friend Class cUndoRedoUnit
    Implements GaldaTro.Interfaces.IUndoRedoUnit

    'this class stores information about a unit of undo in an object
    'DMClientAppName must be set for Undo records
    'The class can store Range Formats, Row Heights, Col Widths, MetaData info, or a combination of any of these.
    'For Paste Undo records, all elements of the resulting range are set, as well as the cleared range which removed all formatting etc
    ' from the paste range. Rather that clear those properities all are set. However the undo notion is set to not redo those fields
    ' in the range that were not set in the copied range. (Bug fixes delta 2.6 and affect only cellcolors, bordercolor, bordertype, )
    ' and are guarded by the fact that a range format for that operation is set on the undo record
    'MetaData2 carries with it the name of the DataProvider that converted the metadata to UndoInfo so that
    ' RestoreMetadata can be called from the proper DataProvider
    Public DMClientAppName As String
    Public UndoText As String
    Public RedoText As String
    Public Info As Object
    Public WkbName As String 'for debug purposes only, set in cBackgroundProcessing/DoUndoRedo



    ''' <summary>
    ''' Each Undo field has a Redo counterpart below with the same meaning. Keep the two lists in
    ''' step.
    ''' </summary>
    Private UndoRange As Microsoft.Office.Interop.Excel.Range
    Private UndoArrayRanges As Microsoft.VisualBasic.Collection
    Private UndoFormulas As Object
    Private UndoFormulasR1C1 As Object
    Private UndoPrefixCharacters As Object
    Private UndoNumberFormats As Object
    Private UndoCellColor As Object
    Private UndoHorizAlign As Object
    Private UndoVertAlign As Object
    Private UndoOrientation As Object
    Private UndoIndents As Object
    Private UndoShrinkToFit As Object
    Private UndoWrapText As Object
    Private UndoMergeCellsRangeState As Object
    Private UndoBorderStyle As Object
    Private UndoBorderWeight As Object
    Private UndoBorderColor As Object
    Private UndoChrFontNames As Object
    Private UndoChrFontStyles As Object
    Private UndoChrFontSizes As Object
    Private UndoChrUnderlines As Object
    Private UndoChrColors As Object
    Private UndoChrScripts As Object
    Private UndoChrStrikethroughs As Object
    Private UndoRowHeights As Object
    Private UndoColWidths As Object
    Private UndoMetadata As Object
    Private UndoMetadata2 As Object
    Private UndoDPName As Object

    Private UndoCommentResizing As List(Of CommentInfo)

    Private Class CommentInfo
        Public Width As Single
        Public Height As Single
        Public Range As Microsoft.Office.Interop.Excel.Range

        Public Sub New(ByVal vComment As Microsoft.Office.Interop.Excel.Comment)
            Me.Width = vComment.Shape.Width
            Me.Height = vComment.Shape.Height
            ' The cell is kept instead of the Comment object, so CommentUndo resizes whatever
            ' comment the cell holds at undo time.
            Me.Range = CType(vComment.Parent, Microsoft.Office.Interop.Excel.Range)
        End Sub
    End Class

    Private RedoRange As Microsoft.Office.Interop.Excel.Range
    Private RedoArrayRanges As Microsoft.VisualBasic.Collection
    Private RedoFormulas As Object
    Private RedoFormulasR1C1 As Object
    Private RedoPrefixCharacters As Object
    Private RedoNumberFormats As Object
    Private RedoCellColor As Object
    Private RedoHorizAlign As Object
    Private RedoVertAlign As Object
    Private RedoOrientation As Object
    Private RedoIndents As Object
    Private RedoShrinkToFit As Object
    Private RedoWrapText As Object
    Private RedoMergeCellsRangeState As Object
    Private RedoBorderStyle As Object
    Private RedoBorderWeight As Object
    Private RedoBorderColor As Object
    Private RedoChrFontNames As Object
    Private RedoChrFontStyles As Object
    Private RedoChrFontSizes As Object
    Private RedoChrUnderlines As Object
    Private RedoChrColors As Object
    Private RedoChrScripts As Object
    Private RedoChrStrikethroughs As Object
    Private RedoRowHeights As Object
    Private RedoColWidths As Object
    Private RedoMetadata As Object
    Private RedoMetadata2 As Object
    Private RedoDPName As Object

    ''' <summary>
    ''' These flags select the properties this record restores. Row heights, column widths, metadata
    ''' and merge cells have no index in GetRangeFormatFilter.
    ''' </summary>
    Private bUndoFontName As Boolean
    Private bUndoFontSize As Boolean
    Private bUndoFontColor As Boolean
    Private bUndoFontStyle As Boolean
    Private bUndoUnderline As Boolean
    Private bUndoStrikethrough As Boolean
    Private bUndoScripts As Boolean
    Private bUndoHorizAlign As Boolean
    Private bUndoVertAlign As Boolean
    Private bUndoOrientation As Boolean
    Private bUndoIndents As Boolean
    Private bUndoShrinkToFit As Boolean
    Private bUndoWrapText As Boolean
    Private bUndoMergeCells As Boolean
    Private bUndoNumberFormat As Boolean
    Private bUndoBorders As Boolean
    Private bUndoCellColor As Boolean
    Private bUndoFormula As Boolean
    Private bUndoRowHeights As Boolean
    Private bUndoColWidths As Boolean
    Private bUndoMetadata As Boolean

#Region "Comments"
    ''' <summary>
    ''' Captures comment sizing before we paste values to an undo object that we can refer to if a user hits undo after the paste.
    ''' Developed in DT Bug Fix 40879.
    ''' </summary>
    ''' <param name="vComments">The comments to capture sizing for.</param>
    ''' <remarks></remarks>
    Public Sub CaptureCommentUndoInfo(ByVal vComments As List(Of Object))

        'Store comment sizing info.
        If UndoCommentResizing Is Nothing Then UndoCommentResizing = New List(Of CommentInfo)
        ' Each element must be a Comment. The cast happens in the For Each, outside the Try, so
        ' any other element ends the method with an exception.
        For Each vComment As Microsoft.Office.Interop.Excel.Comment In vComments
            ' The Try is per comment, so a comment whose Shape cannot be read is logged and
            ' skipped while the others are still captured.
            Try
                'Build the comment info knowing that vComment.Shape may fail depending on what's up with the UI when it captures the info.
                UndoCommentResizing.Add(New CommentInfo(vComment))
            Catch ex As Exception
                EvtaTra.Utilities.Logger.LogError(ex, "t:\source\ralromex\Common\DMXLLibB_NET\cUndoRedoUnit.vb", 176, "CaptureCommentUndoInfo")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Called when the user attempts to reove an undo for a cut and paste of values overtop a comment.
    ''' </summary>
    ''' <remarks>
    ''' Developed in DT Bug Fix 40879
    ''' </remarks>
    Public Sub CommentUndo()
        ' A single Try covers the whole loop, so the first failure, such as a cell that no longer
        ' has a comment, stops the remaining comments from being resized.
        Try
            'Resize comments for this cell.
            For Each vComment As CommentInfo In UndoCommentResizing
                vComment.Range.Comment.Shape.Width = vComment.Width
                vComment.Range.Comment.Shape.Height = vComment.Height
            Next
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex, "t:\source\ralromex\Common\DMXLLibB_NET\cUndoRedoUnit.vb", 619, "CommentUndo")
        End Try
    End Sub
#End Region 'Comments


#Region "Cells"
    ''' <summary>
    ''' The columns of the defined names' info that BinarySort sorts by.
    ''' </summary>
    Friend Const iUndoSortDefinedNamesByCharIndex As Integer = 1
    Friend Const iUndoSortDefinedNamesByCellIndex As Integer = 2

    ''' <summary>
    ''' Records the range's cells as they are now: what the flags name (Default: contents, number
    ''' formats, font and cell colours), one entry per cell.
    ''' </summary>
    Friend Sub Capture(vRange As Microsoft.Office.Interop.Excel.Range, vFlags As iUndoRedo.dmCaptureFlagType)
        Dim all = (vFlags = iUndoRedo.dmCaptureFlagType.Default_Renamed)
        bUndoFormula = all OrElse vFlags.HasFlag(iUndoRedo.dmCaptureFlagType.CellContents)
        bUndoNumberFormat = all OrElse vFlags.HasFlag(iUndoRedo.dmCaptureFlagType.NumberFormat)
        bUndoFontColor = all OrElse vFlags.HasFlag(iUndoRedo.dmCaptureFlagType.FontColor)
        bUndoCellColor = all OrElse vFlags.HasFlag(iUndoRedo.dmCaptureFlagType.BackColor)
        UndoRange = vRange
        ReadCells(UndoFormulasR1C1, UndoNumberFormats, UndoChrColors, UndoCellColor)
    End Sub

    ''' <summary>
    ''' Puts the cells back as recorded, after recording them as they are for Redo; a comments'
    ''' unit gives the comments back their sizes.
    ''' </summary>
    Public Sub Undo() Implements GaldaTro.Interfaces.IUndoRedoUnit.Undo
        If UndoCommentResizing IsNot Nothing Then CommentUndo()
        If UndoRange Is Nothing Then Return
        RedoRange = UndoRange
        ReadCells(RedoFormulasR1C1, RedoNumberFormats, RedoChrColors, RedoCellColor)
        WriteCells(UndoFormulasR1C1, UndoNumberFormats, UndoChrColors, UndoCellColor)
    End Sub

    Public Sub Redo() Implements GaldaTro.Interfaces.IUndoRedoUnit.Redo
        If RedoRange Is Nothing Then Return
        WriteCells(RedoFormulasR1C1, RedoNumberFormats, RedoChrColors, RedoCellColor)
    End Sub

    Private Sub ReadCells(ByRef rFormulas As Object, ByRef rNumberFormats As Object, ByRef rFontColors As Object, ByRef rCellColors As Object)
        Dim count = UndoRange.Count
        Dim formulas(count - 1) As Object, numberFormats(count - 1) As Object, fontColors(count - 1) As Object, cellColors(count - 1) As Object
        For i = 1 To count
            Dim cell As Microsoft.Office.Interop.Excel.Range = UndoRange.Item(i)
            If bUndoFormula Then formulas(i - 1) = cell.FormulaR1C1
            If bUndoNumberFormat Then numberFormats(i - 1) = cell.NumberFormat
            If bUndoFontColor Then fontColors(i - 1) = cell.Font.Color
            If bUndoCellColor Then cellColors(i - 1) = cell.Interior.Color
        Next
        rFormulas = formulas : rNumberFormats = numberFormats : rFontColors = fontColors : rCellColors = cellColors
    End Sub

    Private Sub WriteCells(vFormulas As Object, vNumberFormats As Object, vFontColors As Object, vCellColors As Object)
        For i = 1 To UndoRange.Count
            Dim cell As Microsoft.Office.Interop.Excel.Range = UndoRange.Item(i)
            If bUndoFormula Then cell.FormulaR1C1 = vFormulas(i - 1)
            If bUndoNumberFormat Then cell.NumberFormat = vNumberFormats(i - 1)
            If bUndoFontColor Then cell.Font.Color = vFontColors(i - 1)
            If bUndoCellColor Then cell.Interior.Color = vCellColors(i - 1)
        Next
    End Sub
#End Region
    Private Function GetRangeFormatFilter() As DMUtilities.ExcelAccess.ExcelCpp.RangeFormatFilter
        Try
            ' The filter starts with nothing allowed. Each set bUndo flag opens only its own
            ' indexes, so an unset flag leaves that property out of the restore.
            Dim formatFilter = DMUtilities.ExcelAccess.ExcelCpp.RangeFormatFilter.LeastPermissive()
            If Me.bUndoFormula Then
                ' A formula is restored together with its dynamic-array indexes, so the formula
                ' and its spill state come back as one unit.
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxR1C1Formula)
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxR1C1Formula2)
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxR1C1DynamicArrayBaseCell)
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxDynamicArray)
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxMultiCellDynamicArray)
            End If

            If Me.bUndoNumberFormat Then
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxNumberFormats)
            End If

            ' Any single font flag opens both the font colour and the font name indexes. This
            ' filter does not separate font properties any further.
            If Me.bUndoFontColor OrElse
                Me.bUndoFontName OrElse
                Me.bUndoFontSize OrElse
                Me.bUndoFontStyle OrElse
                Me.bUndoUnderline OrElse
                Me.bUndoStrikethrough OrElse
                Me.bUndoScripts Then
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxFontColors)
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxFontName)
            End If

            If Me.bUndoHorizAlign Then
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxHorizAlign)
            End If
            If Me.bUndoVertAlign Then
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxVertAlign)
            End If
            If Me.bUndoOrientation Then
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxOrientation)
            End If
            If Me.bUndoIndents Then
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxIndents)
            End If
            If Me.bUndoShrinkToFit Then
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxShrinkToFit)
            End If

            If Me.bUndoWrapText Then
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxWrapText)
            End If
            If Me.bUndoCellColor Then
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxCellColors)
            End If

            If Me.bUndoBorders Then
                ' Borders map only to the perimeter index.
                formatFilter.AllowIndex(BelreVo.Interop.DMNative.ExcelRangeFormatArrayIndex.idxPerimeter)
            End If
            Return formatFilter
        Catch vException As Exception
            EvtaTra.Utilities.Logger.LogError("Unable to get UndoRedoUnit RangeFormatFilter",
                            vException,
                            "t:\source\ralromex\Common\DMXLLibB_NET\cUndoRedoUnit.vb",
                            1159,
                            "GetRangeFormatFilter")
            ' Callers get Nothing on failure and must handle it.
            Return Nothing
        End Try
    End Function
End Class
