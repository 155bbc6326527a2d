' Holds the grid layout settings for the auto-format tool and checks them before shapes are
' resized. Spacing must be smaller than the grid in each direction. The cell size left after the
' gaps must reach the size derived from MinShapeSizeInInches, both across and down.
Imports Microsoft.Office.Interop.PowerPoint
Imports DMPresLinkPPT.ShapeTools.ShapeToolsUtilities

Namespace DMPresLinkPPT.ShapeTools.AutoFormatShapesToGrid
Public Class Model

    Private Const MinShapeSizeInInches As Double = 0.5

    Public Enum AlignInto
        Rows
        Columns
    End Enum

    Public Property NumberOfShapesToAlign As Integer
    Public Property OrderShapesBy As OrderBy
    Public Property AlignShapesInto As AlignInto

    ''' <summary>
    ''' In Rows mode this is the row count, and in Columns mode the column count. The other
    ''' dimension comes from GetMaxNumberOfShapesInRowOrColumn.
    ''' </summary>
    Public Property NumberOfRowsOrColumns As Integer
    Public Property GridTop As Single
    Public Property GridLeft As Single
    Public Property GridHeight As Double
    Public Property GridWidth As Double
    Public Property RowSpacing As Double
    Public Property ColumnSpacing As Double
    Public Property DeletePlaceholderShapeUponAlignment As Boolean
    Public Property PlaceholderShape As Shape


    Friend Function AreRowAndColumnSpacingValid() As Boolean
        Return RowSpacing < GridHeight AndAlso ColumnSpacing < GridWidth
    End Function

    Friend Function CanShapesFitIntoGrid() As Boolean
        Dim smallestShapeHeight As Double = CalculateSmallestShapeHeight()
        Dim smallestShapeWidth As Double = CalculateSmallestShapeWidth()
        ' The same minimum is used for both height and width.
        Dim minShapeHeight As Double = mPPTLib.DMInchesToPoints2(MinShapeSizeInInches, 0)
        Return (smallestShapeHeight >= minShapeHeight AndAlso smallestShapeWidth >= minShapeHeight)
    End Function

    Private Function CalculateSmallestShapeHeight() As Double
        Dim numOfRows As Integer
        If AlignShapesInto = AlignInto.Rows Then
            numOfRows = NumberOfRowsOrColumns
        Else
            numOfRows = GetMaxNumberOfShapesInRowOrColumn()
        End If

        ' Grid height minus numOfRows+1 gaps, split evenly. Example: a height of 300 with spacing
        ' 20 and 2 rows gives (300-60)/2 = 120.
        Return (GridHeight - RowSpacing * (numOfRows + 1)) / numOfRows

    End Function

    Private Function CalculateSmallestShapeWidth() As Double
        Dim numOfCols As Integer
        If AlignShapesInto = AlignInto.Columns Then
            numOfCols = NumberOfRowsOrColumns
        Else
            numOfCols = GetMaxNumberOfShapesInRowOrColumn()
        End If

        Return (GridWidth - ColumnSpacing * (numOfCols + 1)) / numOfCols
    End Function

    Private Function GetMaxNumberOfShapesInRowOrColumn() As Integer

        ' Ceiling of shapes divided by the set count. Example: 7 shapes in 3 rows gives 2
        ' remainder 1, so the fullest row holds 3. Integer division throws DivideByZeroException
        ' when NumberOfRowsOrColumns is 0.
        Dim numOfRowsOrCols As Integer = NumberOfShapesToAlign \ NumberOfRowsOrColumns
        Dim extraShapes As Integer = NumberOfShapesToAlign Mod NumberOfRowsOrColumns

        Return If(extraShapes = 0, numOfRowsOrCols, numOfRowsOrCols + 1)
    End Function
End Class
End Namespace
