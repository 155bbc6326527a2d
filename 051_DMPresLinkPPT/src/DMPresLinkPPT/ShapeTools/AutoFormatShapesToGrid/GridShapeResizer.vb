' Shrinks a set of PowerPoint shapes so they fit inside the grid described by a Model, laid out
' either in rows or in columns. The public entry point picks the row path or the column path. Each
' path computes its size limits once, then walks the groups produced by
' GridShapeAlignment.VectorsOfShapes and resizes every shape against those limits. In the main
' direction each group gets its own limit, while the cross direction gets one limit shared by all
' groups. A limit of positive infinity means no resizing is needed.
Imports System.Collections.Generic
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports DMPresLinkPPT.ShapeTools
Imports DMPresLinkPPT.ShapeTools.ShapeToolsUtilities
Imports EvtaTra.Utilities
Namespace DMPresLinkPPT.ShapeTools.AutoFormatShapesToGrid
Module GridShapeResizer
    ''' <summary>
    ''' Requires a model and at least one shape. Any AlignShapesInto value other than Rows goes down
    ''' the column path. The list is turned into a List with ToList before it is handed on.
    ''' </summary>
    Public Sub ResizeShapesToFitInGrid(model As Model, shapesToAlign As IList(Of Shape))
        If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
        If shapesToAlign Is Nothing OrElse shapesToAlign.Count = 0 Then _
            Throw New ArgumentException(NameOf(shapesToAlign))

        If model.AlignShapesInto = Model.AlignInto.Rows Then
            ResizeShapesByRow(model, shapesToAlign.ToList())
        Else
            ResizeShapesByColumn(model, shapesToAlign.ToList())
        End If
    End Sub

    Private Sub ResizeShapesByRow(model As Model, shapesToAlign As List(Of Shape))
        Try
            Dim numberOfRows As Integer = model.NumberOfRowsOrColumns
            ' Widths are limited per row because each row's own shapes and gaps must fit the grid
            ' width. Height gets a single limit because all rows stack into one grid height.
            Dim maxShapeWidths As List(Of Double) = CalculateMaxShapeWidthsInEachRow(shapesToAlign, _
                                                                        numberOfRows, _
                                                                        model.ColumnSpacing, _
                                                                        model.GridWidth)
            Dim maxShapeHeight As Double = CalculateMaxShapeHeight(shapesToAlign, _
                                                                   numberOfRows, _
                                                                   model.RowSpacing, _
                                                                   model.GridHeight)
            Dim rowNum = 1
            ' This loop and CalculateMaxShapeWidthsInEachRow call VectorsOfShapes with the same
            ' list and count, so the n-th row here lines up with entry n-1 of maxShapeWidths.
            For Each row In GridShapeAlignment.VectorsOfShapes(shapesToAlign, numberOfRows)
                For Each shape In row
                    ResizeShapeToFitInGrid(shape, maxShapeHeight, maxShapeWidths(rowNum - 1))
                Next shape
                rowNum += 1
            Next row
        Catch ex As Exception
            Logger.LogError(ex)            
            ' The caught exception is logged but not attached to the new one, so callers see only
            ' this message.
            Throw New Exception("Failed to resize shapes by row")
        End Try
    End Sub

    Private Sub ResizeShapesByColumn(model As Model, shapesToAlign As List(Of Shape))
        Try
            Dim numberOfColumns As Integer = model.NumberOfRowsOrColumns
            ' Mirror of the row path with the axes swapped: each column gets its own height limit,
            ' and one width limit applies to every column.
            Dim maxShapeheights As List(Of Double) = CalculateMaxShapeHeightsInEachColumn(shapesToAlign, _
                                                                                          numberOfColumns, _
                                                                                          model.RowSpacing, _
                                                                                          model.GridHeight)
            Dim maxShapeWidth As Double = CalculateMaxShapeWidth(shapesToAlign, _
                                                                 numberOfColumns, _
                                                                 model.ColumnSpacing, _
                                                                 model.GridWidth)
            Dim colNum = 1
            For Each col In GridShapeAlignment.VectorsOfShapes(shapesToAlign, numberOfColumns)
                For Each shape As Shape In col
                    ResizeShapeToFitInGrid(shape, maxShapeheights(colNum - 1), maxShapeWidth)
                Next shape
                colNum += 1
            Next col
        Catch ex As Exception
            Logger.LogError(ex)            
            Throw New Exception("Failed to resize shapes by column")
        End Try
    End Sub

    ''' <summary>
    ''' Returns one entry per group, in the order VectorsOfShapes yields them. Each entry is either
    ''' a compressed width or positive infinity when the row already fits.
    ''' </summary>
    Private Function CalculateMaxShapeWidthsInEachRow(shapesToAlign As List(Of Shape), _
                                               numberOfRows As Integer, _
                                               specifiedColumnSpacing As Double, _
                                               specifiedGridWidth As Double) As List(Of Double)
        Try
            Dim calculatedMaxShapeWidths As New List(Of Double)(numberOfRows)            
            For Each row In GridShapeAlignment.VectorsOfShapes(shapesToAlign, numberOfRows)
                Dim numberOfColumns As Integer = row.Count
                Dim sumOfShapeWidths As Double = 0
                For Each shape As Shape In row
                    sumOfShapeWidths += shape.Width
                Next shape

                ' A row of n shapes has n+1 gaps. Example: widths 100, 150 and 200 with spacing 10
                ' give 4*10+450 = 490.
                Dim widthOfRow As Double = (numberOfColumns + 1) * specifiedColumnSpacing + sumOfShapeWidths
                If widthOfRow > specifiedGridWidth Then
                    ' Grid won't be able to fit all the shapes. Compress the shapes so that all the shapes fit in grid.
                    Dim newShapeWidth As Double = _
                        (sumOfShapeWidths - (widthOfRow - specifiedGridWidth)) / numberOfColumns
                    ' When the gaps alone exceed the grid width, share the grid width among the shapes.
                    If newShapeWidth <= 0 Then newShapeWidth = specifiedGridWidth / numberOfColumns
                    ' The overflow is removed evenly. With a grid of 400, the example gives
                    ' (450-90)/3 = 120 per shape, and 3*120+40 = 400. For the fallback, spacing
                    ' 150 with two shapes of total width 100 in a 400 grid gives (100-150)/2 =
                    ' -25, so each shape gets 400/2 = 200 instead. The value is an upper bound, so
                    ' narrower shapes stay as they are.
                    calculatedMaxShapeWidths.Add(newShapeWidth)
                Else
                    ' All the shapes can fit into grid as is. Leave them untouched.
                    calculatedMaxShapeWidths.Add(Double.PositiveInfinity)
                End If
            Next row

            Return calculatedMaxShapeWidths
        Catch ex As Exception
            Logger.LogError(ex)            
            Throw New Exception("Failed to calculate max shape widths for each row of shapes")
        End Try
    End Function

    ''' <summary>
    ''' Sums the tallest shape of each row and adds numberOfRows+1 gaps. If the total overflows the
    ''' grid height, the overflow is spread evenly over numberOfRows. Example: row maxima 80 and 120
    ''' with spacing 20 in a grid of 200 give 60+200 = 260, so the limit is (200-60)/2 = 70.
    ''' </summary>
    Private Function CalculateMaxShapeHeight(shapesToAlign As List(Of Shape), _
                                     numberOfRows As Integer, _
                                     specifiedRowSpacing As Double, _
                                     specifiedGridHeight As Double) As Double
        Try
            Dim sumOfMaxShapeHeightInRows As Double = 0

            For Each row In GridShapeAlignment.VectorsOfShapes(shapesToAlign, numberOfRows)
                Dim maxShapeHeightInRow As Double = 0
                For Each shape As Shape In row
                    maxShapeHeightInRow = Math.Max(maxShapeHeightInRow, CDbl(shape.Height))
                Next shape
                sumOfMaxShapeHeightInRows += maxShapeHeightInRow
            Next row

            Dim heightOfGrid As Double = (numberOfRows + 1) * specifiedRowSpacing + sumOfMaxShapeHeightInRows

            If heightOfGrid > specifiedGridHeight Then
                ' Grid won't be able to fit all the shapes. Compress the shapes so that all the shapes fit in grid.
                Return (sumOfMaxShapeHeightInRows - (heightOfGrid - specifiedGridHeight)) / numberOfRows
            Else
                ' All the shapes can fit in the grid as is. Leave them untouched
                Return Double.PositiveInfinity
            End If
        Catch ex As Exception
            Logger.LogError(ex)            
            Throw New Exception("Failed to calculate max shape height")
        End Try
    End Function

    ''' <summary>
    ''' Per-column counterpart of CalculateMaxShapeWidthsInEachRow. It stacks each column's shape
    ''' heights with numOfRows+1 vertical gaps and compresses only the columns that overflow the
    ''' grid height.
    ''' </summary>
    Private Function CalculateMaxShapeHeightsInEachColumn(shapesToAlign As List(Of Shape),
                                                   numOfColumns As Integer,
                                                   specifiedRowSpacing As Double,
                                                   specifiedGridHeight As Double) As List(Of Double)
        Try
            Dim calculateMaxShapeHeights As New List(Of Double)(numOfColumns)

            For Each col In GridShapeAlignment.VectorsOfShapes(shapesToAlign, numOfColumns)
                Dim numOfRows As Integer = col.Count
                Dim sumOfShapeHeightsInColumn As Double = 0
                For Each shape As Shape In col
                    sumOfShapeHeightsInColumn += shape.Height
                Next shape

                Dim heightOfColumn As Double = (numOfRows + 1) * specifiedRowSpacing + sumOfShapeHeightsInColumn

                If heightOfColumn > specifiedGridHeight Then
                    ' Example: heights 60 and 90 with spacing 10 in a grid of 150 give 30+150 =
                    ' 180, so the limit is (150-30)/2 = 60.
                    Dim newShapeHeight = (sumOfShapeHeightsInColumn - (heightOfColumn - specifiedGridHeight)) / numOfRows
                    ' When the gaps alone exceed the grid height, share the grid height among the shapes.
                    If newShapeHeight <= 0 Then newShapeHeight = specifiedGridHeight / numOfRows
                    calculateMaxShapeHeights.Add(newShapeHeight)
                Else
                    ' All the shapes can fit in the grid as is. Leave them untouched
                    calculateMaxShapeHeights.Add(Double.PositiveInfinity)
                End If
            Next col

            Return calculateMaxShapeHeights
        Catch ex As Exception
            Logger.LogError(ex)            
            Throw New Exception("Failed to calculate max shape heights for each column of shapes")
        End Try
    End Function

    ''' <summary>
    ''' Uses the widest shape of each column, since one width limit covers all columns. Example:
    ''' column maxima 100 and 200 with spacing 20 in a grid of 250 give 60+300 = 360, so the limit
    ''' is (300-110)/2 = 95.
    ''' </summary>
    Private Function CalculateMaxShapeWidth(shapesToAlign As List(Of Shape),
                                     numOfColumns As Integer,
                                     specifiedColumnSpacing As Double,
                                     specifiedGridWidth As Double) As Double
        Try
            Dim widthOfSumOfMaxColumnWidths As Double = 0

            For Each col In GridShapeAlignment.VectorsOfShapes(shapesToAlign, numOfColumns)
                Dim maxShapeWidth As Double = 0
                For Each shape As Shape In col
                    maxShapeWidth = Math.Max(maxShapeWidth, CDbl(shape.Width))
                Next shape
                widthOfSumOfMaxColumnWidths += maxShapeWidth
            Next col

            Dim widthOfGrid As Double = (numOfColumns + 1) * specifiedColumnSpacing + widthOfSumOfMaxColumnWidths

            If widthOfGrid > specifiedGridWidth Then
                Return (widthOfSumOfMaxColumnWidths - (widthOfGrid - specifiedGridWidth)) / numOfColumns

            Else
                ' All the shapes can fit in the grid as is. Leave them untouched
                Return Double.PositiveInfinity
            End If
        Catch ex As Exception
            Logger.LogError(ex)            
            Throw New Exception("Failed to calculate max shape width")
        End Try
    End Function


    ''' <summary>
    ''' Applies the height limit first, then tests the width that results from it, so a shape can be
    ''' shrunk twice. ScaleWidth and ScaleHeight with msoFalse scale relative to the current size,
    ''' anchored at the top-left. The assignment after each call then sets the limited dimension to
    ''' the limit exactly. Infinite limits never trigger either branch.
    ''' </summary>
    Private Sub ResizeShapeToFitInGrid(shape As Shape,
                                              maxShapeHeight As Double,
                                              maxShapeWidth As Double)
        If shape.Height > maxShapeHeight Then
            ' Example: a height of 200 against a limit of 70 gives a factor of 0.35.
            Dim heightScalingFactor As Single = CSng(maxShapeHeight / shape.Height)
            shape.ScaleWidth(heightScalingFactor, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
            shape.Height = CSng(maxShapeHeight)
        End If

        If shape.Width > maxShapeWidth Then
            Dim widthScalingFactor As Single = CSng(maxShapeWidth / shape.Width)
            shape.ScaleHeight(widthScalingFactor, MsoTriState.msoFalse, MsoScaleFrom.msoScaleFromTopLeft)
            shape.Width = CSng(maxShapeWidth)
        End If
    End Sub
End Module
End Namespace
