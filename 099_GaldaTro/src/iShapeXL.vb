' Shape helpers for Excel workbooks: listing shapes per sheet, finding a shape from a "Sheet!Name"
' address, building sheet-qualified names, renaming with a workbook-wide name check, and finding a
' group shape from the current selection. Names flow from ShapeNameSheetLevel into
' ShapeNameNoBang, which feeds RenameShape and the de-duplication of group names. TakeGroupPicture
' wraps CopyGroupPicture in a TemporaryShapeActivator, which unhides and selects the shape and
' then restores line, selection and workbook state on dispose. Picture methods return -1 for
' success and 67 for failure. GetWorksheetFromShape is the common way back from a shape to its
' sheet and workbook.
Imports DMVBLibB.iString
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports ShapeRange = Microsoft.Office.Interop.Excel.ShapeRange
Imports DMVBLibB
Imports DMXLLibB.GroupShapes
Imports EvtaTra.Utilities
Imports DMCoiCom_NET

Partial Public Class iShapeXL
    ' Make sure to allow entry if onlyGroupShapes is true
    Public Shared Function AllShapes(ByVal wkb As Workbook, Optional onlyGroupShapes As Boolean = False) As IEnumerable(Of Shape)
        Dim collection As List(Of Shape) = New List(Of Shape)

        ' One try wraps both loops, so an error on any sheet ends the enumeration, and the shapes
        ' gathered up to that point are still returned.
        Try
            For Each xlWorksheet As Worksheet In wkb.Worksheets
                For Each xlShape As Shape In xlWorksheet.Shapes
                    ' When onlyGroupShapes is False every shape passes; otherwise only shapes of
                    ' type msoGroup are kept.
                    If Not onlyGroupShapes OrElse xlShape.Type = MsoShapeType.msoGroup Then 'Check if entry condition is true
                        collection.Add(xlShape)
                    End If
                Next xlShape
            Next xlWorksheet
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

        Return collection
    End Function


    ''' <summary>
    ''' Unhides and activates the shape's workbook and sheet before reading the selection, so the
    ''' ByRef outputs describe the selection on that sheet just before the shape is selected.
    ''' rOrigRange is assigned only when the selection is a range, so otherwise it keeps the
    ''' caller's value. An error is logged, and the outputs may then be only partly filled.
    ''' </summary>
    Public Shared Sub ShapeActivate(ByVal shape As Shape _
    , Optional ByRef rOrigRange As Range = Nothing _
    , Optional ByRef rOrigChart As Chart = Nothing _
    , Optional ByRef rOrigShapeRange As ShapeRange = Nothing)
        Try
            Dim wks As Worksheet = GetWorksheetFromShape(shape)
            Dim wkb As Workbook = wks.Parent
            oWorkbook.WkbHide(wkb, False)
            wkb.Activate()
            wks.Activate()
            If iRange.IsSelectionTypeRange(Nothing) Then rOrigRange = HostApp.Selection
            rOrigShapeRange = SafeXLCalls.TryGetSelectedShapeRange(HostApp)
            rOrigChart = HostApp.ActiveChart
            shape.Select()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Shared Function ShapeFromAddr(ByVal vWkb As Workbook _
                                        , ByVal vSheetLevelAddr As String _
    ) As Shape
        Try
            Dim lSheetName As String = ""
            Dim lXLApp As Application = vWkb.Application
            Dim lWkbName = vWkb.Name
            ' The workbook is fetched again by name from its own application's Workbooks
            ' collection before use.
            Dim lWkb As Workbook = lXLApp.Workbooks(lWkbName)

            ' Only sheet-qualified addresses are handled; text without "!" gives Nothing.
            ' lSheetName is passed to StripWksName and then used as the sheet key, so that call is
            ' relied on to fill it. After an exception the function returns its default, Nothing.
            If InStr(1, vSheetLevelAddr, "!") > 0 Then
                Dim lShapeName = oDMVBLib.iString.StripWksName(vSheetLevelAddr, lSheetName, True)
                ShapeFromAddr = ShapeByName(lWkb.Worksheets(lSheetName), lShapeName)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Shapes.Item throws for an unknown name, so a missing shape is logged as an error and returns
    ''' Nothing, just like a Nothing worksheet.
    ''' </summary>
    Public Shared Function ShapeByName(ByVal vWks As Worksheet, ByVal vName As String) As Shape
        Try
            If vWks Is Nothing Then
                ShapeByName = Nothing
                Exit Function
            End If
            Return vWks.Shapes.Item(vName)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return Nothing
        End Try

    End Function


    ' Function: ShapeNameSheetLevel
    ' Returns a Sheet Level Name for the shape that is guaranteed to be unique among all the shapes on the
    ' workbook (the parent of the worksheet) for that shape

    Public Shared Function ShapeNameSheetLevel(ByVal vShape As Shape) As String
        Try
            If vShape Is Nothing Then
                Logger.LogError("No shape was passed into this function.")
                Return Nothing
            End If

            Dim lWks As Worksheet = GetWorksheetFromShape(vShape)
            ' Example: a shape "Group 3" on sheet "Data" gives "Data!Group 3".
            Return lWks.Name & "!" & vShape.Name
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
        Return Nothing
    End Function

    Public Shared Function IsShapeOnHiddenWorksheet(ByVal shape As Shape) As Boolean

        Try
            ' Hidden and very hidden sheets both count as hidden, since anything other than
            ' xlSheetVisible is True. An error gives False, which treats the sheet as visible.
            Dim shapeWorksheet As Worksheet = GetWorksheetFromShape(shape)
            ' Application.ScreenUpdating must be set to false before doing this
            Return shapeWorksheet.Visible <> XlSheetVisibility.xlSheetVisible
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return False
        End Try

    End Function

    Public Shared Function ShapeNameNoBang(vShape As Shape) As String
        Try
            ' Builds the sheet-level name and then removes the sheet part again, so a renamed
            ' shape can be compared by its bare name.
            Return oDMVBLib.iString.StripWksName(ShapeNameSheetLevel(vShape), "", False)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
        Return Nothing
    End Function

    ' Search the entire workbook for the given shape name
    <DebuggerStepThrough>
    Public Function ShapeExists(ByVal vWkb As Workbook, ByVal vName As String) As Boolean
        ' Stops at the first sheet that has the name. The inner try keeps a failure on one sheet
        ' from ending the search, although ShapeByName already catches its own errors.
        Try
            For Each lWks As Worksheet In vWkb.Worksheets
                Try
                    If ShapeByName(lWks, vName) IsNot Nothing Then Return True
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Refuses a name held by any shape on any sheet of the workbook, including this shape itself,
    ''' so renaming a shape to its current name returns False. After the rename the name is read
    ''' back, and True is returned only if Excel kept it exactly.
    ''' </summary>
    Public Function RenameShape(vShape As Shape, vNameOnly As String) As Boolean
        Try
            Dim lWkb As Workbook = GetWorksheetFromShape(vShape).Parent
            If lWkb IsNot Nothing Then
                If Not ShapeExists(lWkb, vNameOnly) Then
                    vShape.Name = vNameOnly
                    If ShapeNameNoBang(vShape) = vNameOnly Then Return True
                End If
            End If
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
        Return False
    End Function

    Public Shared Function TryGetGroupShapeFromSelection(<System.Runtime.InteropServices.Out> ByRef rGroupShape As Shape) As Boolean
        Try
            ' Cleared first, so a False return from the early exit or from the final path leaves
            ' the output as Nothing.
            rGroupShape = Nothing

            If HostApp.Selection Is Nothing Then
                Return False
            End If

            ' Want to try to get the Chart's embedded object shape
            If HostApp.ActiveChart IsNot Nothing AndAlso iChartXL.TryGetParentGroupFromChart(HostApp.ActiveChart, rGroupShape) Then
                Return True
            End If

            ' Lookup order: the active chart's parent group (checked above), then the group that
            ' contains the selected shapes, then a single selected shape that is itself a group.
            Dim dmSelectedShapeRange As ShapeRange = SafeXLCalls.TryGetSelectedShapeRange(HostApp)

            If dmSelectedShapeRange IsNot Nothing Then
                If SafeXLCalls.TryGetParentGroupFromShapeRange(dmSelectedShapeRange, rGroupShape) Then
                    Return True
                End If

                If dmSelectedShapeRange.Count = 1 AndAlso dmSelectedShapeRange(1).Type = MsoShapeType.msoGroup Then
                    rGroupShape = dmSelectedShapeRange(1)
                    Return True
                End If
            End If

            Return False
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Example: three groups all named "G" become "G", "G (2)" and "G (3)". The first is added as
    ''' "G"; the second finds "G" taken and "G (2)" free; the third finds both taken and gets "G
    ''' (3)". An exception ends the pass, and any later groups keep their names.
    ''' </summary>
    Private Sub EnsureGroupNamesUnique(vWkb As Workbook)
        Try
            Dim lIdxUniqueGroupNames As Object = New iCollection

            ' Only the workbook's group shapes are indexed and renamed; other shapes keep their names.
            For Each lGrpShp As Shape In AllShapes(vWkb, True)
                RenameShapeIfNeeded(lIdxUniqueGroupNames, lGrpShp)
                ' Each group is indexed under its name after any rename, so later duplicates see
                ' it. Keys have no sheet prefix, so groups on different sheets clash as well.
                lIdxUniqueGroupNames.Add(lGrpShp, ShapeNameNoBang(lGrpShp))
            Next
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A shape whose name another shape of the workbook has already (the index, by name) is
    ''' renamed "name (2)", "name (3)" ... to the first name still free.
    ''' </summary>
    Private Sub RenameShapeIfNeeded(vIdxUniqueNames As Object, vShape As Shape)
        ' The index arrives typed as Object; anything other than an iCollection throws here, and
        ' the caller catches it.
        Dim index = CType(vIdxUniqueNames, DMVBLibB.iCollection)
        Dim name As String = ShapeNameNoBang(vShape)
        If Not HasKey(index, name) Then Return
        Dim number = 2
        ' Only names already in the index count as taken, so non-group shapes are not checked
        ' here.
        While HasKey(index, name & " (" & number & ")")
            number += 1
        End While
        vShape.Name = name & " (" & number & ")"
    End Sub

    ''' <summary>
    ''' Any failure of Item, such as a missing key, counts as absent, and so does an entry that
    ''' holds Nothing.
    ''' </summary>
    Private Shared Function HasKey(vIndex As DMVBLibB.iCollection, vKey As String) As Boolean
        Try
            Return vIndex.Item(vKey) IsNot Nothing
        Catch
            Return False
        End Try
    End Function

    Private Partial Class TemporaryShapeActivator
        Inherits EvtaTra.DisposableBase

        Private _shapeToCopy As Shape
        Private _shouldRemoveOutsideBorder As Boolean
        Private _isBorderVisible As MsoTriState
        Private _selectedRange As Range
        Private _selectedChart As Chart
        Private _selectedShapeRange As ShapeRange
        ''' <summary>
        ''' The _originalInactive fields hold the selection from before the shape's workbook is
        ''' activated. The _selected fields receive what ShapeActivate reads after activation.
        ''' </summary>
        Private _originalInactiveRange As Range
        Private _originalInactiveChart As Chart
        Private _originalInactiveShapeRange As ShapeRange
        Private _wkb As Workbook
        Private _isWkbHidden As Boolean
        Private _isWkbSaved As Boolean


        ''' <summary>
        ''' Shows the shape's workbook, remembers what was selected there and selects the shape
        ''' (its outside line hidden when asked), for a picture of it.
        ''' </summary>
        Public Sub New(shapeToCopy As Shape, shouldRemoveOutsideBorder As Boolean)
            _shapeToCopy = shapeToCopy
            _shouldRemoveOutsideBorder = shouldRemoveOutsideBorder
            _wkb = GetWorksheetFromShape(shapeToCopy).Parent
            ' Hidden state and Saved flag are captured before ShapeActivate unhides the workbook
            ' and before the selection and line changes, so OnDispose can put both back.
            _isWkbHidden = iWorkbook.WkbIsHidden(_wkb)
            _isWkbSaved = _wkb.Saved
            If iRange.IsSelectionTypeRange(Nothing) Then _originalInactiveRange = HostApp.Selection
            _originalInactiveChart = HostApp.ActiveChart
            _originalInactiveShapeRange = SafeXLCalls.TryGetSelectedShapeRange(HostApp)
            ShapeActivate(shapeToCopy, _selectedRange, _selectedChart, _selectedShapeRange)
            If shouldRemoveOutsideBorder Then
                ' The line state is stored only when it is about to be hidden; _isBorderVisible
                ' means nothing otherwise.
                _isBorderVisible = shapeToCopy.Line.Visible
                shapeToCopy.Line.Visible = MsoTriState.msoFalse
            End If
        End Sub

        ''' <summary>
        ''' Puts the line, the selection and the workbook's hidden and saved state back.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            If _shouldRemoveOutsideBorder Then _shapeToCopy.Line.Visible = _isBorderVisible
            ' A selected shape range is restored in preference to a cell range. The original
            ' active chart is not reselected.
            If _originalInactiveShapeRange IsNot Nothing Then
                _originalInactiveShapeRange.Select()
            ElseIf _originalInactiveRange IsNot Nothing Then
                _originalInactiveRange.Select()
            End If
            If _isWkbHidden Then oWorkbook.WkbHide(_wkb, True)
            ' Reset last, so the line, selection and hide changes above don't leave the workbook
            ' marked as changed.
            _wkb.Saved = _isWkbSaved
        End Sub

    End Class

    ''' <summary>
    ''' Returns -1 on success and 67 when the shape is Nothing, the copy fails or an exception
    ''' occurs.
    ''' </summary>
    Public Function TakeGroupPicture(groupToCopy As Shape _
                                 , shouldCopyWithXLPrinter As Boolean _
                                 , Optional shouldRemoveOutsideBorder As Boolean = False) As Integer
        Try
            If groupToCopy Is Nothing Then
                Logger.LogError("Can't take group shape picture: group shape object is not set")
                Return 67
            End If

            Logger.LogDebug($"shouldRemoveOutsideBorder={shouldRemoveOutsideBorder}")

            ' Using ensures the activator's OnDispose restores state after the copy, even when
            ' CopyGroupPicture throws, and before the outer catch logs the error.
            Using shapeActivator As New TemporaryShapeActivator(groupToCopy, shouldRemoveOutsideBorder)
                Return CopyGroupPicture(groupToCopy, shouldCopyWithXLPrinter)
            End Using

        Catch ex As Exception
            Logger.LogError(ex)
            Return 67
        End Try
    End Function

    ''' <summary>
    ''' Climbs the Parent chain through late binding until an object's type name is "Worksheet". If
    ''' the chain runs out, the result is Nothing; if an object has no Parent, the error is caught
    ''' and Nothing is returned.
    ''' </summary>
    Public Shared Function GetWorksheetFromShape(shape As Shape) As Worksheet
        If shape Is Nothing Then Return Nothing

        Try
            Dim obj As Object = shape

            While obj IsNot Nothing AndAlso _
                Not String.Equals(TypeName(obj), "Worksheet", StringComparison.OrdinalIgnoreCase)
                obj = obj.Parent
            End While

            Return obj
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    Private Function CopyGroupPicture(groupToCopy As Shape _
                           , shouldCopyWithXLPrinter As Boolean) As Integer
        Try
            If groupToCopy Is Nothing Then Return 67

            ' The clipboard is emptied before copying.
            ClearoutClipboard()

            Dim status As Boolean

            ' The printer path asks for xlPrinter appearance with xlScreen passed as the other
            ' appearance and GroupsImgWriter as the last argument. The screen path uses xlScreen
            ' for both and passes False.
            If shouldCopyWithXLPrinter Then
                status = CopyPictureAvoidError(groupToCopy, XlPictureAppearance.xlPrinter, XlCopyPictureFormat.xlPicture, XlPictureAppearance.xlScreen, GroupsImgWriter)
            Else
                status = CopyPictureAvoidError(groupToCopy, XlPictureAppearance.xlScreen, XlCopyPictureFormat.xlPicture, XlPictureAppearance.xlScreen, False)
            End If

            If status Then
                Logger.LogDebug("CopyGroupPicture succeeded")
                Return -1
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

        ' Reached when the copy status is False or after an exception, so an exception is logged
        ' twice before 67 is returned.
        Logger.LogError("CopyGroupPicture failed")
        Return 67
    End Function

End Class
