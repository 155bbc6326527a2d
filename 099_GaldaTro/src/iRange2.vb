#Region "Imports"

Imports System.Runtime.InteropServices
Imports EvtaTra.Utilities
Imports BelreVo.Interop.DMNative
Imports Excel = Microsoft.Office.Interop.Excel

#End Region


Partial Public Class iRange2
	

#Region "Take Range Picture 5"

    ''' <param name="vForPPT">Optional parameter, if NOT NULL (as type object) then use PPT Dims and offsets</param>
    Public Function TakeRangePicture5(ByVal vRange As Excel.Range,
                                                          ByVal vBlackFonts As Integer,
                                                          ByVal vRemoveOSBorder As Boolean,
                                                          ByVal vXLPrinter As Boolean,
                                                          Optional ByVal vForPPT As Object = Nothing,
                                                          Optional ByVal vHeightWidthRatio As Double = 0) As Boolean

        ' The fill colour passed is dmColorUnchanged, so this overload only changes fonts.
        ' vBlackFonts is forwarded as the font colour.
        Return TakeRangePicture6(vRange, vBlackFonts, mDOM.oDMVBLib.iConst2.dmColorUnchanged,
                                                                 vRemoveOSBorder, vXLPrinter, vForPPT, vHeightWidthRatio)

    End Function

#End Region

#Region "Take Range Picture 6"

    ' This function will select the passed object, selecting the cell or shape (depending on the
    ' type of object the vRange argument is, and with the ranges 1st cell in any case).  Set the
    ' font color if the user wants every cell font set to a certain color.  Set the background color of
    ' every cell to white (this is for both print and preview and copy to word). Satisfy the request
    ' to remove borders (by coloring them white or removing completely, depending on the original
    ' border color).  Set the print area to be the requested range. Make the picture and copy
    ' it to the clipboard, where it is immediately available as an object for use in pasting to whatever.
    ' The objects region, font color, font settings, color, borders, and print area are all restored to
    ' their original state.

    ''' <param name="vForPPT">Optional parameter, if NOT NULL (as type object) then use PPT Dims and offsets</param>
    Public Function TakeRangePicture6(ByVal vRange As Excel.Range,
                                                          ByVal vFontColor As Integer,
                                                          ByVal vFillColor As Integer,
                                                          ByVal vRemoveOSBorder As Boolean,
                                                          ByVal vXLPrinter As Boolean,
                                                          Optional ByVal vForPPT As Object = Nothing,
                                                          Optional ByVal vHeightWidthRatio As Double = 0) As Boolean
        ' The restorer is disposed when the implementation returns or throws, so its cleanup
        ' always runs after the picture is taken.
        Using New CameraShapeLinkRestorer
            Return TakeRangePicture6Impl(vRange, vFontColor, vFillColor, vRemoveOSBorder, vXLPrinter, vForPPT, vHeightWidthRatio)
        End Using
    End Function


    ''' <summary>
    ''' Copies a picture of the range to the clipboard (with the printer's appearance when
    ''' vXLPrinter) with its fonts in vFontColor and its cells filled with vFillColor unless either
    ''' is dmColorUnchanged; the colours are put back afterwards. The picture is of the range as
    ''' Excel lays it out: its outside border and PowerPoint's sizes are left as they are.
    ''' </summary>
    Private Function TakeRangePicture6Impl(ByVal vRange As Excel.Range,
                                           ByVal vFontColor As Integer,
                                           ByVal vFillColor As Integer,
                                           ByVal vRemoveOSBorder As Boolean,
                                           ByVal vXLPrinter As Boolean,
                                           ByVal vForPPT As Object,
                                           ByVal vHeightWidthRatio As Double) As Boolean
        If vRange Is Nothing Then Return False
        Dim unchanged As Integer = mDOM.oDMVBLib.iConst2.dmColorUnchanged
        Dim address As String = vRange.Address(External:=True)
        Dim origFontColors As Object() = Nothing
        Dim origFillColors As New List(Of Object)
        Try
            If vFontColor <> unchanged Then
                origFontColors = ExcelRangeFormatHelper.GetExcelRangePropertyCollection(address, ExcelPropertyArrayOperation.colorFont, True)
                FixExcelBugWhenColoringCellWithMixedFonts(vRange)
                ColorRangeFont(vRange, origFontColors, vFontColor)
                For Each cell As Excel.Range In vRange.Cells
                    ColorCellWithRedNegativeNumberFormat(cell)
                Next
            End If
            If vFillColor <> unchanged Then
                For Each cell As Excel.Range In vRange.Cells
                    origFillColors.Add(cell.Interior.Color)
                Next
                vRange.Interior.Color = vFillColor
            End If
            Return mDOM.CopyPictureAvoidError(vRange,
                                              If(vXLPrinter, Excel.XlPictureAppearance.xlPrinter, Excel.XlPictureAppearance.xlScreen),
                                              Excel.XlCopyPictureFormat.xlPicture,
                                              Excel.XlPictureAppearance.xlScreen,
                                              vXLPrinter)
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        Finally
            If origFontColors IsNot Nothing Then ExcelRangeFormatHelper.SetExcelRangePropertyCollection(address, ExcelPropertyArrayOperation.colorFont, origFontColors, True)
            Dim i = 0
            For Each color In origFillColors
                i += 1
                vRange.Cells(i).Interior.Color = color
            Next
        End Try
    End Function

    ''' <summary>
    ''' Gives the whole cell the font of its first character (name, size, style and colour).
    ''' </summary>
    Private Shared Sub ReapplyFontPropsOfFirstCharacterInCell(cell As Excel.Range)
        Dim first = cell.Characters(1, 1).Font
        With cell.Font
            .Name = first.Name
            .Size = first.Size
            .Bold = first.Bold
            .Italic = first.Italic
            .Color = first.Color
        End With
    End Sub

    Private Shared Sub FixExcelBugWhenColoringCellWithMixedFonts(selectedRange As Excel.Range)

        ' Throws before iterating, so a Nothing range never reaches the COM loop.
        If selectedRange Is Nothing Then Throw New ArgumentNullException("selectedRange")

        For Each cell As Excel.Range In selectedRange.Cells
            If IsMixedFontCell(cell) Then
                ReapplyFontPropsOfFirstCharacterInCell(cell)
            End If
        Next

    End Sub

#End Region
#Region "Error handling TakeExcelCameraPicture"
    ''' <summary>
    ''' Color those cells with errors, back to their original color
    ''' This is exactly (copied and modified variable names and comments ) what was originally in TakeExcelCameraPicture
    ''' It was coded because there is a bug in excel where if a cell has mixed font styles, then you cannot color it - the whole thing gets colored 
    ''' BUT if the cell has an error then the color gets applied correctly ?!?
    ''' So here we are getting around that issue by coloring the red error font and then turning it back to what it originally was
    ''' looking at the whole group (FixExcelBugWhenColoringCellWithMixedFonts) you might think that we could color the entire range first and then iterate through each of the mixed font cells ONLY
    ''' careful!!! if you do that it would revert their color back to the ORIGINAL color 
    ''' and then what was the point of ReapplyFontPropsOfFirstCharacter anyway ?
    ''' </summary>
    Friend Shared Function IsMixedFontCell(cell As Excel.Range) As Boolean
        Try
            ' A missing Font object is treated as mixed, so the caller still reapplies the font
            ' properties.
            If cell.Font Is Nothing Then
                Return True
            Else
                With cell.Font
                    ' Excel returns DBNull for a Font property when the characters in the cell
                    ' differ in that property, so any DBNull means the cell has mixed formatting.
                    If (IsDBNull(.Name) OrElse
                        IsDBNull(.Color) OrElse
                        IsDBNull(.Bold) OrElse
                        IsDBNull(.Italic) OrElse
                        IsDBNull(.Size) OrElse
                        IsDBNull(.Strikethrough) OrElse
                        IsDBNull(.Subscript) OrElse
                        IsDBNull(.Superscript) OrElse
                        IsDBNull(.Underline)) Then

                        Return True   ' Mixed font 
                    End If
                End With
            End If
            Return False
        Catch ex As Exception
           Logger.LogWarning(ex.Message)
            ' Any COM failure counts as not mixed, so that cell is left as it is.
            Return False
        End Try
    End Function

    Friend Delegate Function IsErrorDelegate(cell As Excel.Range) As Boolean
    Friend Shared Property TestIsErrorFunction As IsErrorDelegate = Nothing

    Friend Shared ReadOnly Property IsError As IsErrorDelegate
        Get
            ' Tests can set TestIsErrorFunction to replace the Excel check. When it is Nothing,
            ' ExcelIsError is used.
            Return If(TestIsErrorFunction IsNot Nothing, TestIsErrorFunction, AddressOf ExcelIsError)
        End Get
    End Property

    Private Shared Function ExcelIsError(cell As Excel.Range) As Boolean
        If cell Is Nothing Then
            Return False
        End If
        Try
            Dim val = cell.Value2
            ' Value2 returns numbers as Double and error cells as Integer error codes. Any
            ' non-Integer value is therefore not an error.
            If Not TypeOf (val) Is Integer Then
                Return False
            End If

            ' The known codes are matched locally. Other Integer values fall back to the worksheet
            ' ISERROR function.
            If [Enum].IsDefined(GetType(ExcelErrEnum), val) Then
                Return True
            End If

            Return mDOM.HostApp.WorksheetFunction.IsError(val)
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try

    End Function

    Public Shared Function TryGetError(cell As Excel.Range, ByRef rError As ErrorWrapper) As Boolean
        If Not IsError(cell) Then
            Return False
        End If
        Try
            ' Reached only after IsError accepted the cell, so Value2 should hold the Integer
            ' error code. A conversion failure returns False and leaves rError unchanged.
            Dim valueAsError = Convert.ToInt32(cell.Value2)
            rError = New ErrorWrapper(valueAsError)
            Return True
        Catch
            Return False
        End Try
    End Function


    ''' <summary>If the cell has a red negative number formatting, then color it appropriately before taking it as a picture html</summary>
    ''' <history>
    ''' 10.2020     task 46601 When taking picture of ranges, apply negative number formatting prevailing at window settings
    ''' </history>
    Private Shared Sub ColorCellWithRedNegativeNumberFormat(targetCell As Excel.Range)
        Try
            ' If it's numeric and font is not white, check that the number formatting is set to red  
            Dim isNumericAndNotWhite As Boolean = mDOM.oRange.CellType(targetCell) = iXLLibConst.DMCellType.CellNumeric AndAlso
                                                  Not (targetCell.Font.Color = mConst.WhiteRgbColor)

            If isNumericAndNotWhite AndAlso targetCell.Value < 0 Then
                ' The second section of a number format applies to negative values. For example,
                ' "#,##0;[Red]-#,##0" splits into two parts, and the second contains [Red]. A
                ' single-section format is never recoloured.
                Dim parts As String() = CStr(targetCell.NumberFormat).Split(";"c)
                If parts.Length > 1 AndAlso parts(1).Contains("[Red]") Then
                    ' The font is changed in place. Nothing here restores the previous colour.
                    targetCell.Font.Color = mConst.RedRgbColor
                End If
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    Private Sub ColorRangeFont(vRange As Excel.Range, origFontColors() As Object, Optional fontColor As Integer = 0,
                               Optional vHasMultipleColors As List(Of Boolean) = Nothing)
        Try
            ' Decorate the font color Array to include invisible rows/columns
            Dim origFontColorsWithHiddenRowCol(origFontColors.Length) As Object

            Dim m As Object = DMLinkLib.ExceptionColors.GetValidExceptionColors()

            ' This code makes everything work with hidden rows/columns
            Dim colsInOrigFontColors = vRange.Columns.Count
            ' Get a list of hidden row indexes from a range
            Dim hiddenRows = New HashSet(Of Integer)
            For i = 1 To vRange.Rows.Count
                If vRange.Rows(i).Hidden Then
                    hiddenRows.Add(i)
                End If
            Next
            ' Get a list of hidden column indexes from a range
            Dim hiddenColumns = New HashSet(Of Integer)
            For i = 1 To colsInOrigFontColors
                If vRange.Columns(i).Hidden Then
                    hiddenColumns.Add(i)
                End If
            Next
            ' Populate the font color array with the requested color value
            For i = 0 To origFontColors.Length - 1
                ' Maps the flat index to a 1-based row and column, filling row by row. For
                ' example, with 3 columns, i = 7 gives row 3 and column 2. It assumes
                ' origFontColors was built row-major over every cell of vRange, hidden ones
                ' included.
                Dim origFontColorRow As Object = Int(i / colsInOrigFontColors) + 1
                Dim origFontColorCol As Object = (i Mod colsInOrigFontColors) + 1
                ' Entries for hidden rows or columns stay Nothing in the array passed on, so those
                ' cells are never given the requested colour.
                If hiddenRows.Contains(origFontColorRow) OrElse hiddenColumns.Contains(origFontColorCol) Then
                    Continue For
                End If

                Dim origFontColor As Object = origFontColors(i)
                Dim hasMultipleColors As Boolean = False
                ' The multiple-colours list is used only when it has one entry per cell. Otherwise
                ' every cell is treated as single-coloured rather than risking a misaligned
                ' lookup.
                If (vHasMultipleColors IsNot Nothing AndAlso vHasMultipleColors.Count = origFontColors.Length) Then
                    hasMultipleColors = vHasMultipleColors(i)
                End If
                ' And binds tighter than OrElse, so this reads as hasMultipleColors OrElse (a
                ' colour is present AndAlso ShouldApplyColor). A multi-coloured cell is always
                ' recoloured, even when its stored colour is Nothing.
                If hasMultipleColors OrElse origFontColor IsNot Nothing AndAlso iRange.ShouldApplyColor(origFontColor, m) Then
                    origFontColorsWithHiddenRowCol(i) = fontColor
                End If
            Next

            ExcelRangeFormatHelper.SetExcelRangePropertyCollection(vRange.Address(External:=True), ExcelPropertyArrayOperation.ExcelPropertyFontColor, origFontColorsWithHiddenRowCol, True)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub
#End Region


    Friend Delegate Function IsTextManuallyHiddenDelegate(range As Excel.Range) As Boolean

    Friend Shared Property TestIsTextManuallyHiddenFunction As IsTextManuallyHiddenDelegate

    Friend Shared ReadOnly Property IsTextManuallyHidden As IsTextManuallyHiddenDelegate
        Get
            Return If(TestIsTextManuallyHiddenFunction IsNot Nothing, TestIsTextManuallyHiddenFunction, AddressOf CompareColorIsTextManuallyHidden)
        End Get
    End Property

    Private Shared Function CompareColorIsTextManuallyHidden(cell As Excel.Range) As Boolean
        Try
            ' Text counts as hidden only when the font colour exactly equals the fill colour. Any
            ' failure reading either colour returns False.
            Return cell.Font.Color = cell.Interior.Color
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function


    Public Shared Function IsCellBlank(vCell As Excel.Range) As Boolean
        If vCell Is Nothing Then
            Throw New ArgumentException("vCell parameter is null")
        End If
        ' Only single-cell ranges are accepted. Both argument checks throw before the Try, so
        ' callers see these exceptions.
        If vCell.Count > 1 Then
            Throw New ArgumentException("vCell must be a single cell range")
        End If
        Try
            ' Value, not Value2. A Nothing value or an empty string counts as blank. Any
            ' exception, such as one raised while reading error or spill cells, is logged and the
            ' cell is reported as not blank.
            Dim oCellValue = vCell.Value
            If oCellValue Is Nothing Then
                Return True
            ElseIf TypeOf (oCellValue) Is String AndAlso String.IsNullOrEmpty(oCellValue) Then
                Return True
            End If
        Catch ex As Exception
            ' passing errors or spills in object model
            Logger.LogError(ex)
        End Try
        Return False
    End Function


#Region "Support enums"


    Friend Enum ExcelErrEnum
        ''' <summary>
        ''' The low 16 bits are Excel's error numbers; for example, &amp;H7D7 is 2007, #DIV/0!. As
        ''' Integer these constants are negative, which matches the values Value2 returns.
        ''' </summary>
        ErrDiv0 = &H800A07D7     ' #DIV/0! 
        ErrNA = &H800A07FA       ' #N/A        
        ErrName = &H800A07ED     ' #NAME?      
        ErrNull = &H800A07D0     ' #NULL!      
        ErrNum = &H800A07F4      ' #NUM!       
        ErrRef = &H800A07E7      ' #REF!       
        ErrValue = &H800A07DF    ' #VALUE!     
        ErrSpill = &H800A07FD    ' #SPILL!     
    End Enum


#End Region

End Class

Friend Class iStyle

    Public FriendlyName As String
    Public NumberFormat As String
    Public FontName As String
    Public Size_Renamed As Integer
    Public Bold As Boolean
    Public Italics As Boolean
    Public Underline As Excel.XlUnderlineStyle
    Public FontColor As Integer
    Public AsFontColor As Integer
    Public CellColor As Integer
    Public AsCellColor As Integer
    Public TrueCellColor As Integer
    Public HorizontalAlignment As Excel.XlHAlign
    Public VerticalAlignment As Excel.XlVAlign
    Public Orientation As Excel.XlOrientation
    Public Indents As Integer
    Public ShrinkToFit As Boolean
    Public WrapText As Boolean
    Public FontStrikeThrough As Boolean
    Public AccessLevel As DMVBLibB.iEnum.ConstAccessLevel
    Public Comments As String
    Public BorderStyle As Excel.XlLineStyle
    Public BorderWeight As Excel.XlBorderWeight
    Public BorderColor As Integer
    Public AsBorderColor As Integer
    Public bBorderTop As Boolean
    Public bBorderBottom As Boolean
    Public bBorderLeft As Boolean
    Public bBorderRight As Boolean
    Public bBordersInternal As Boolean
    '=== the following are transient flags used by DMStyleSet ==============
    Public bTransNumberFormat As Boolean
    Public bTransFontSetting As Boolean
    Public bTransFontStyle As Boolean
    Public bTransFontSize As Boolean
    Public bTransUnderline As Boolean
    Public bTransFontColor As Boolean
    Public bTransCellColor As Boolean
    Public bTransHorizontalAlignment As Boolean
    Public bTransVerticalAlignment As Boolean
    Public bTransOrientation As Boolean
    Public bTransIndents As Boolean
    Public bTransShrinkToFit As Boolean
    Public bTransWrapText As Boolean
    Public bTransStrikeThrough As Boolean
    Public bTransBorders As Boolean
    '======================================================================
    Public Category As Integer

End Class




Partial Public Class iUndoRedo
    Implements DMInterfaces.IRedoUndoController


#Region "Interface Implementation"

    Private ReadOnly _undoRedoCore As GaldaTro.UndoRedo.UndoRedoCore

    ''' <summary>
    ''' Constructor that helps us create a "delegating" undoredo iface as the C#
    ''' side is expecting. 
    ''' </summary>
    Public Sub New(undoRedoCore As UndoRedo.UndoRedoCore)
        ' Initialisation runs before the core is assigned, so it must not use _undoRedoCore.
        Class_Initialize_Renamed()
        _undoRedoCore = undoRedoCore
    End Sub

    Public Sub Subscribe(dmProductCodeName As String, undoRedoIF As Object)
        _undoRedoCore.Subscribe(dmProductCodeName, undoRedoIF)
    End Sub

    Public Sub CaptureCommentUndo(vComments As List(Of Object), vUndoRedoDisplayName As String)
        _undoRedoCore.CaptureCommentUndo(vComments, vUndoRedoDisplayName)
    End Sub

    Public Sub CaptureGenericUndo(vGenericRange As Excel.Range, vUndoRedoDisplayName As String)
        ' The plain capture always uses the Default_Renamed flags. Use CaptureGenericUndo2 for
        ' specific parts.
        _undoRedoCore.CaptureGenericUndo(vGenericRange, vUndoRedoDisplayName, dmCaptureFlagType.Default_Renamed)
    End Sub

    Public Sub CaptureTransparentUndo()
        _undoRedoCore.CaptureTransparentUndo()
    End Sub

    Public Sub SetGenericUndo()
        _undoRedoCore.SetGenericUndo()
    End Sub

    Public Sub SetGenericUndoWithInfo(Optional vWkbName As String = "", Optional vInfo As Object = Nothing)
        _undoRedoCore.SetGenericUndoWithInfo(vWkbName, vInfo)
    End Sub

    Public Function DMUndoSet(Optional ByRef rUndoCaption As String = "") As Boolean
        Return _undoRedoCore.DMUndoSet(rUndoCaption)
    End Function

    Public Function DMRedoSet(Optional ByRef rRedoCaption As String = "") As Boolean
        Return _undoRedoCore.DMRedoSet(rRedoCaption)
    End Function

    Public Sub ClearUndoStack()
        _undoRedoCore.ClearUndoStack()
    End Sub

    Public Sub ClearRedoStack()
        _undoRedoCore.ClearRedoStack()
    End Sub

    Public Sub DMUndo()
        _undoRedoCore.DMUndo()
    End Sub

    Public Sub DMRedo()
        _undoRedoCore.DMRedo()
    End Sub

    Public Function SetUndoCellMax(Optional vUndoCellMax As Object = Nothing) As Integer
        Return _undoRedoCore.SetUndoCellMax(vUndoCellMax)
    End Function

#End Region


#Region "Undo MergeCells"
    Private _undoSettings As EvtaTra.Models.SafeHashtable

    Public ReadOnly Property UndoMergeCells As Boolean
        Get
            ' Without the cached settings, every read goes to the registry.
            If _undoSettings Is Nothing Then
                Return UndoMergeCellsReg()
            Else
                Return _undoSettings("UndoMergeCells")
            End If
        End Get
    End Property

    Public Function SetUndoMergeCells(Optional vUndoMergeCells As Object = Nothing) As Boolean
        ' Nothing means the default of True. The registry is written before the cache, so both
        ' hold the same value.
        If vUndoMergeCells Is Nothing Then
            vUndoMergeCells = True
        End If
        If mDOM.UndoRedoProduct IsNot Nothing Then
            mDOM.UndoRedoProduct.DMProductSetRegKeyValue("MergeCells", vUndoMergeCells, False, "", DMVBLibB.iWinAPI.HKEY_CURRENT_USER)
        End If
        If _undoSettings IsNot Nothing Then
            _undoSettings("UndoMergeCells") = CBool(vUndoMergeCells)
        End If
        Return CBool(vUndoMergeCells)
    End Function

    Private Function UndoMergeCellsReg() As Boolean
        Dim regValue As String
        If mDOM.UndoRedoProduct IsNot Nothing Then
            regValue = mDOM.UndoRedoProduct.DMProductGetRegKeyValueStr("MergeCells", False, "", DMVBLibB.iWinAPI.HKEY_CURRENT_USER)
        End If
        ' When UndoRedoProduct is Nothing, regValue is still Nothing, which VB treats as equal to
        ' "". The default of True is then returned without writing anything.
        If regValue = "" Then
            ' A missing registry value is written back as True, so the next read finds it.
            Return SetUndoMergeCells(Nothing)
        Else
            Return CBool(regValue)
        End If
    End Function

    ''' <summary>
    ''' These are bit flags and can be combined with Or. Default_Renamed (0) sets no bit.
    ''' </summary>
    Public Enum dmCaptureFlagType
        Default_Renamed = 0
        CellContents = 2 ^ 0
        NumberFormat = 2 ^ 1
        FontColor = 2 ^ 2
        FontOther = 2 ^ 3
        FontEffects = 2 ^ 4
        Alignment = 2 ^ 5
        BackColor = 2 ^ 6
        Borders = 2 ^ 7
        RowColInfo = 2 ^ 8
        Metadata = 2 ^ 9
        CaptureAll = CellContents Or NumberFormat Or FontColor Or FontOther Or FontEffects Or Alignment Or BackColor Or Borders Or RowColInfo Or Metadata
    End Enum

#End Region

    ''' <summary>
    ''' The undo and redo stacks (mDOM's), empty at first.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        If mDOM.UndoStack Is Nothing Then mDOM.UndoStack = New Collection
        If mDOM.RedoStack Is Nothing Then mDOM.RedoStack = New Collection
    End Sub

    ''' <summary>
    ''' Records the range for undo as CaptureGenericUndo does, only what the flags
    ''' (dmCaptureFlagType) name.
    ''' </summary>
    Public Sub CaptureGenericUndo2(vGenericRange As Excel.Range, vUndoRedoDisplayName As String, vCaptureFlags As Integer)
        _undoRedoCore.CaptureGenericUndo(vGenericRange, vUndoRedoDisplayName, CType(vCaptureFlags, dmCaptureFlagType))
    End Sub

#Region "Interface IDMUndoRedo Implementation"

    Private Sub DMInterfaces_IRedoUndoController_CaptureGenericUndo(range As Object, undoEntryText As String) Implements DMInterfaces.IRedoUndoController.CaptureGenericUndo
        CaptureGenericUndo(CType(range, Excel.Range), undoEntryText)
    End Sub

    Private Sub DMInterfaces_IRedoUndoController_CaptureGenericUndo2(range As Object, undoEntryText As String, captureFlags As Integer) Implements DMInterfaces.IRedoUndoController.CaptureGenericUndo2
        CaptureGenericUndo2(CType(range, Excel.Range), undoEntryText, captureFlags)
    End Sub

    Private Sub DMInterfaces_IRedoUndoController_CaptureTransparentUndo() Implements DMInterfaces.IRedoUndoController.CaptureTransparentUndo
        CaptureTransparentUndo()
    End Sub


    Private Sub DMInterfaces_IRedoUndoController_ClearStacks() Implements DMInterfaces.IRedoUndoController.ClearStacks
        ' This goes straight to the core. No ClearStacks wrapper exists on this class.
        _undoRedoCore.ClearStacks()
    End Sub

    Private Sub DMInterfaces_IRedoUndoController_DMRedo() Implements DMInterfaces.IRedoUndoController.DMRedo
        DMRedo()
    End Sub

    Private Sub DMInterfaces_IRedoUndoController_DMUndo() Implements DMInterfaces.IRedoUndoController.DMUndo
        DMUndo()
    End Sub


    Private Sub DMInterfaces_IRedoUndoController_SetGenericUndo() Implements DMInterfaces.IRedoUndoController.SetGenericUndo
        SetGenericUndo()
    End Sub

    Private Function DMInterfaces_IRedoUndoController_Subscribe(productName As String, handler As DMInterfaces.IRedoUndoHandler) As Boolean Implements DMInterfaces.IRedoUndoController.Subscribe
        Subscribe(productName, handler)
        Return True
    End Function


#End Region

End Class




Partial Public Class iWorkbook

    ''' <summary>
    ''' Adds a new workbook with Excel's and the program's events off while it opens.
    ''' </summary>
    Public Function NoEventsAddWkb() As Excel.Workbook
        Using lXLState As New iXLState
            lXLState.SaveState(iXLState.dmSaveFlags.dmSaveXLEvents Or iXLState.dmSaveFlags.dmSaveDMEvents)
            Return mDOM.HostApp.Workbooks.Add()
        End Using
    End Function

    ''' <summary>
    ''' Whether the workbook is open read only.
    ''' </summary>
    Public Function FileIsReadOnly(ByVal vWkb As Excel.Workbook) As Boolean
        Return vWkb.ReadOnly
    End Function

    ''' <summary>
    ''' Copies a template file of the active template folder into AltStartupPathUtility's
    ''' TemplateFolder, replacing the copy there.
    ''' </summary>
    Public Sub SyncTemplate(ByVal vTemplateDirectory As String, ByVal vFileName As String)
        Dim lTarget As String = AltStartupPathUtility.TemplateFolder()
        IO.Directory.CreateDirectory(lTarget)
        IO.File.Copy(IO.Path.Combine(vTemplateDirectory, vFileName), IO.Path.Combine(lTarget, vFileName), True)
    End Sub

#Region "Try Get From Color Index"

    <DebuggerStepThrough()>
    Public Shared Function WorkbookExists(workbookName As String) As Boolean
        Try
            ' Workbooks(name) throws when no workbook has that name. The Catch turns this into
            ' False.
            If (mDOM.HostApp.Workbooks(workbookName) Is Nothing) Then
                WorkbookExists = False
            Else
                WorkbookExists = True
            End If
        Catch
            WorkbookExists = False
        End Try
    End Function

    <DebuggerStepThrough()>
    Private Shared Function TryGetColorFromColorIndex(ByVal workbook As Excel.Workbook, ByVal colorIndex As Integer) As Integer
        ' We place the try-catch inside a function to obscure the cov hits
        Try
            Return workbook.Colors(colorIndex)
        Catch ex As Exception
            ' Nothing converts to 0 for an Integer, so a failed lookup cannot be told apart from a
            ' colour value of 0.
            Return Nothing
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Hides (vHide) or shows the workbook's windows.
    ''' </summary>
    Public Sub WkbHide(ByVal vWkb As Excel.Workbook, ByVal vHide As Boolean)
        For Each window As Excel.Window In vWkb.Windows
            window.Visible = Not vHide
        Next
    End Sub

    ''' <summary>
    ''' Whether none of the workbook's windows is visible.
    ''' </summary>
    Public Shared Function WkbIsHidden(ByVal vWkb As Excel.Workbook) As Boolean
        For Each window As Excel.Window In vWkb.Windows
            If window.Visible Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Sets Excel's calculation mode (an XlCalculation) and gives the one before it; 0 when it
    ''' could not be set (no workbook open).
    ''' </summary>
    Public Function ApplyCalculationSetting(ByVal vCalculation As Integer) As Integer
        Try
            If mDOM.HostApp.Workbooks.Count = 0 Then Return 0
            Dim before As Integer = mDOM.HostApp.Calculation
            mDOM.HostApp.Calculation = CType(vCalculation, Excel.XlCalculation)
            Return before
        Catch ex As Exception
            Logger.LogError(ex)
            Return 0
        End Try
    End Function

    Friend Function IsWorkbookAlreadyOpen(ByRef lWkb As Excel.Workbook,
                                          ByVal vApp As Excel.Application,
                                          ByVal vWkbName As String,
                                          ByVal lFull As String,
                                          ByVal vPath As String,
                                          Optional ByRef rConflict As Boolean = False) As Boolean
        Try
            lWkb = TryGetWorkbook(vApp, vWkbName)
            If lWkb Is Nothing Then
                Return False
            End If

            ' The same name at the same path is the workbook asked for. A read-only hidden copy is
            ' marked Saved so closing it later raises no save prompt.
            If PathsMatch(lWkb.Path, vPath) Then
                If IsWorkbookOpenedForRefresh(lWkb) Then
                    lWkb.Saved = True
                End If
                Return True
            End If

            ' The same name at a different path is a conflict. HandleConflictFile may close the
            ' workbook and set lWkb to Nothing, and False is returned either way.
            HandleConflictFile(lWkb, lFull, rConflict)
            Return False
        Catch ex As Exception
            ' On an exception False is returned, but lWkb may still hold the workbook found before
            ' the failure.
            Logger.LogError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Overridable, like the helpers below, so a derived class can replace the file and workbook
    ''' checks.
    ''' </summary>
    Friend Overridable Sub HandleConflictFile(ByRef lWkb As Excel.Workbook, ByVal lFull As String, ByRef rConflict As Boolean)
        ' Conflict is assumed unless the open copy is a refresh copy and the requested file
        ' exists. Only then is it closed without saving, which frees the name.
        rConflict = True
        If IsWorkbookOpenedForRefresh(lWkb) AndAlso FileExists(lFull) Then
            lWkb.Saved = True
            lWkb.Close(False)
            rConflict = False
            lWkb = Nothing
        End If
    End Sub

    Friend Overridable Function IsWorkbookOpenedForRefresh(ByVal workbook As Excel.Workbook) As Boolean
        ' A workbook counts as opened for refresh only when it is both read-only and hidden.
        Return workbook.ReadOnly AndAlso WkbIsHidden(workbook)
    End Function

    Friend Overridable Function PathsMatch(ByVal wkbPath As String, ByVal vPath As String) As Boolean
        Return mDOM.oDMVBLib.iFile.PathsMatch(DMVBLibB.iFile.UseUNCs(wkbPath), vPath)
    End Function

    Friend Overridable Function FileExists(ByVal vPathOrFileFullName As String) As Boolean
        Return DMVBLibB.iFile.FileExists(vPathOrFileFullName)
    End Function

    Public Overridable Function TryGetWorkbook(ByVal app As Excel.Application, ByVal workbookName As String) As Excel.Workbook
        Return SafeXLCalls.TryGetWorkbook(app, workbookName)
    End Function

End Class

Partial Public Class iWorkbook2

    Friend Delegate Function GetWkbDelegate(ByRef rWkbName As String,
                                            ByVal path As String,
                                            ByVal fileId As Object,
                                            ByVal readOnlyOk As Boolean,
                                            ByVal getWkbMetadata As WkbData.GetSourceWkbMetadata,
                                            ByVal xlStateData As WkbData.XlStateData,
                                            ByVal editable As Boolean) As Excel.Workbook

    Friend Overridable Property TestIsDmsLibInitialized As Boolean? = Nothing

    Friend ReadOnly Property IsDmsLibInitialized As Boolean
        Get
            ' When the test value is set, it overrides the value from mDOM.
            Return If(TestIsDmsLibInitialized.HasValue, TestIsDmsLibInitialized.Value, mDOM.IsDmsLibInitialized)
        End Get
    End Property

    ''' <summary>
    ''' The workbook saved to the DMS is open already: it is found by its name.
    ''' </summary>
    Private Function GetDmsWkb(ByRef rWkbName As String, ByVal path As String, ByVal fileId As Object, ByVal readOnlyOk As Boolean,
                               ByVal getWkbMetadata As WkbData.GetSourceWkbMetadata, ByVal xlStateData As WkbData.XlStateData, ByVal editable As Boolean) As Excel.Workbook
        getWkbMetadata.Opened = False
        Return SafeXLCalls.TryGetWorkbook(mDOM.HostApp, rWkbName)
    End Function

    ''' <summary>
    ''' The source workbook: the one open already from that folder, else opened from its file (read
    ''' only when that will do and it needs no editing), alerts off while it opens. Another open
    ''' workbook of the same name is a conflict: Nothing.
    ''' </summary>
    Private Function GetNonDmsWkb(ByRef rWkbName As String, ByVal path As String, ByVal fileId As Object, ByVal readOnlyOk As Boolean,
                                  ByVal getWkbMetadata As WkbData.GetSourceWkbMetadata, ByVal xlStateData As WkbData.XlStateData, ByVal editable As Boolean) As Excel.Workbook
        Dim fullName As String = DMVBLibB.iString.MakeFullName(rWkbName, path)
        Dim wkb As Excel.Workbook = Nothing
        Dim conflict As Boolean
        If If(mDOM.oWorkbook, New iWorkbook).IsWorkbookAlreadyOpen(wkb, mDOM.HostApp, rWkbName, fullName, path, conflict) Then Return wkb
        getWkbMetadata.IsConflictFileOpen = conflict
        If conflict Then Return Nothing

        xlStateData.DisplayAlerts = mDOM.HostApp.DisplayAlerts
        mDOM.HostApp.DisplayAlerts = False
        Try
            wkb = mDOM.HostApp.Workbooks.Open(fullName, UpdateLinks:=0, ReadOnly:=readOnlyOk AndAlso Not editable)
            getWkbMetadata.Opened = True
            rWkbName = wkb.Name
            Return wkb
        Finally
            mDOM.HostApp.DisplayAlerts = xlStateData.DisplayAlerts
        End Try
    End Function

    ''' <summary>
    ''' A link's source workbook, found open or opened as GetWkbMethod decides (read only where
    ''' vReadOnlyOk); Nothing when it cannot be had. vGetSrcWkbMD says whether it was opened and
    ''' whether another workbook of its name was in the way.
    ''' </summary>
    Public Function GetSourceWkb(ByVal vFileName As String, ByVal vPath As String, ByVal vFileUID As Object, ByVal vReadOnlyOk As Boolean, ByVal vGetSrcWkbMD As WkbData.GetSourceWkbMetadata, Optional ByVal vEditable As Boolean = False) As Excel.Workbook
        Try
            Return GetWkbMethod(vFileUID)(vFileName, vPath, vFileUID, vReadOnlyOk, vGetSrcWkbMD, New WkbData.XlStateData, vEditable)
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    Friend Function GetWkbMethod(ByVal fileId As Object) As GetWkbDelegate
        ' If the DmsLib is initialized, a fileId is present (in GAL save to DMS case)
        ' we dont want to do a full open in this case. So give us GetDmsWkb which will just get a reference
        ' to the already opened workbook.
        If IsDmsLibInitialized AndAlso fileId <> "" Then
            Return AddressOf GetDmsWkb
        Else
            Return AddressOf GetNonDmsWkb
        End If
    End Function

End Class
