''' <summary>
''' Holds one public Boolean per formatting aspect (edges, interior, fonts, alignment, wrap, borders
''' and others), plus number-format collections for the interior and each edge; the flags start
''' False.
''' </summary>
Public Class StyleFormatInformation
	Public TopRow As Boolean
	Public BottomRow As Boolean
	Public LeftCol As Boolean
	Public RightCol As Boolean
	Public Interior As Boolean
	Public NumberFormat As Boolean
	Public FontSetting As Boolean
	Public FontStyle As Boolean
	Public FontSize As Boolean
	Public Underline As Boolean
	Public FontColor As Boolean
	Public CellColor As Boolean
	Public HorizontalAlignment As Boolean
	Public VerticalAlignment As Boolean
	Public Orientation As Boolean
	Public Indents As Boolean
	Public ShrinkToFit As Boolean
	Public WrapText As Boolean
	Public Strikethrough As Boolean
	Public Borders As Boolean
	''' <summary>
	''' The five collections start as Nothing until some code assigns them.
	''' </summary>
	Public InteriorNumFormats As Collection
	Public LeftColNumFormats As Collection
	Public RightColNumFormats As Collection
	Public TopRowNumFormats As Collection
	Public BottomRowNumFormats As Collection
End Class
