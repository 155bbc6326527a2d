' Holds one named cell format and moves it between this object and an Excel range. Apply writes it
' to a range, IsApplied compares it with a range's first cell, Capture reads a first cell back
' into it, and Copy gives an independent object. Each format part has a transparency flag: when it
' is set, Apply and IsApplied skip that part, while Capture still reads it. Borders use one line
' style, weight and colour for every side whose flag is on. Json.NET serializes all fields under
' the names in their attributes.
Imports EvtaTra
Imports DMVBLibB.iEnum
Imports Microsoft.Office.Interop
Imports Newtonsoft.Json

Public Class cStyle

    ''' <summary>
    ''' Serialized as Name. cStyles keys styles by this text, and toggles and table styles store it
    ''' to find the style again when loaded.
    ''' </summary>
    <JsonProperty("Name")>
    Public FriendlyName As String

    <JsonProperty("NumberFormat")>
    Public NumberFormat As String

    <JsonProperty("FontName")>
    Public FontName As String

    <JsonProperty("Size")>
    Public Size As Integer

    <JsonProperty("Bold")>
    Public Bold As Boolean

    <JsonProperty("Italics")>
    Public Italics As Boolean

    <JsonProperty("Underline")>
    Public Underline As Excel.XlUnderlineStyle

    <JsonProperty("FontColor")>
    Public FontColor As Integer

    <JsonProperty("AsFontColor")>
    Public AsFontColor As Integer

    <JsonProperty("CellColor")>
    Public CellColor As Integer

    <JsonProperty("AsCellColor")>
    Public AsCellColor As Integer

    <JsonProperty("HorizontalAlignment")>
    Public HorizontalAlignment As Excel.XlHAlign

    <JsonProperty("VerticalAlignment")>
    Public VerticalAlignment As Excel.XlVAlign

    <JsonProperty("Orientation")>
    Public Orientation As Excel.XlOrientation

    <JsonProperty("Indents")>
    Public Indents As Integer

    <JsonProperty("ShrinkToFit")>
    Public ShrinkToFit As Boolean

    <JsonProperty("WrapText")>
    Public WrapText As Boolean

    <JsonProperty("FontStrikeThrough")>
    Public FontStrikeThrough As Boolean

    <JsonProperty("AccessLevel")>
    Public AccessLevel As ConstAccessLevel

    <JsonProperty("Comments")>
    Public Comments As String

    ''' <summary>
    ''' One line style, weight and colour serve every side that is drawn.
    ''' </summary>
    <JsonProperty("BorderStyle")>
    Public BorderStyle As Excel.XlLineStyle

    <JsonProperty("BorderWeight")>
    Public BorderWeight As Excel.XlBorderWeight

    <JsonProperty("BorderColor")>
    Public BorderColor As Integer

    <JsonProperty("AsBorderColor")>
    Public AsBorderColor As Integer

    <JsonProperty("BorderTop")>
    Public bBorderTop As Boolean

    <JsonProperty("BorderBottom")>
    Public bBorderBottom As Boolean

    <JsonProperty("BorderLeft")>
    Public bBorderLeft As Boolean

    <JsonProperty("BorderRight")>
    Public bBorderRight As Boolean

    ''' <summary>
    ''' One flag covers both the inside horizontal and the inside vertical lines.
    ''' </summary>
    <JsonProperty("BorderInternal")>
    Public bBordersInternal As Boolean

    ''' <summary>
    ''' Each Trans flag below, when True, makes Apply and IsApplied leave the matching part of the
    ''' range alone.
    ''' </summary>
    <JsonProperty("TransparentNumberFormat")>
    Public bTransNumberFormat As Boolean

    <JsonProperty("TransparentFontSetting")>
    Public bTransFontSetting As Boolean

    <JsonProperty("TransparentFontStyle")>
    Public bTransFontStyle As Boolean

    <JsonProperty("TransparentFontSize")>
    Public bTransFontSize As Boolean

    <JsonProperty("TransparentUnderline")>
    Public bTransUnderline As Boolean

    <JsonProperty("TransparentFontColor")>
    Public bTransFontColor As Boolean

    <JsonProperty("TransparentCellColor")>
    Public bTransCellColor As Boolean

    <JsonProperty("TransparentHorizontalAlignment")>
    Public bTransHorizontalAlignment As Boolean

    <JsonProperty("TransparentVerticalAlignment")>
    Public bTransVerticalAlignment As Boolean

    <JsonProperty("TransparentOrientation")>
    Public bTransOrientation As Boolean

    <JsonProperty("TransparentIndents")>
    Public bTransIndents As Boolean

    <JsonProperty("TransparentShrinkToFit")>
    Public bTransShrinkToFit As Boolean

    <JsonProperty("TransparentWrapText")>
    Public bTransWrapText As Boolean

    <JsonProperty("TransparentStrikeThrough")>
    Public bTransStrikeThrough As Boolean

    ''' <summary>
    ''' Covers all six border positions at once: Apply returns before touching any border.
    ''' </summary>
    <JsonProperty("TransparentBorders")>
    Public bTransBorders As Boolean

    <JsonProperty("Category")>
    Public Category As mConst.DMStyleCategory


    ''' <summary>
    ''' Gives the range this style's formats; a part marked transparent (bTrans...) is left as the
    ''' range has it, and the borders are drawn on the sides the style names.
    ''' </summary>
    Public Sub Apply(ByVal vRange As Excel.Range)
        If Not bTransNumberFormat Then vRange.NumberFormat = NumberFormat
        If Not bTransFontSetting Then vRange.Font.Name = FontName
        If Not bTransFontSize Then vRange.Font.Size = Size
        ' In a one-line If, the statement after the colon is also conditional, so Italic is set
        ' only together with Bold.
        If Not bTransFontStyle Then vRange.Font.Bold = Bold : vRange.Font.Italic = Italics
        If Not bTransUnderline Then vRange.Font.Underline = Underline
        If Not bTransFontColor Then vRange.Font.Color = FontColor
        If Not bTransStrikeThrough Then vRange.Font.Strikethrough = FontStrikeThrough
        If Not bTransCellColor Then vRange.Interior.Color = CellColor
        If Not bTransHorizontalAlignment Then vRange.HorizontalAlignment = HorizontalAlignment
        If Not bTransVerticalAlignment Then vRange.VerticalAlignment = VerticalAlignment
        If Not bTransOrientation Then vRange.Orientation = Orientation
        If Not bTransIndents Then vRange.IndentLevel = Indents
        If Not bTransShrinkToFit Then vRange.ShrinkToFit = ShrinkToFit
        If Not bTransWrapText Then vRange.WrapText = WrapText
        ' Sides whose flag is False are not cleared; they keep whatever line the range already
        ' had. For example, with only bBorderTop set, only the top edge changes.
        If bTransBorders Then Return
        Dim vSides As New Dictionary(Of Excel.XlBordersIndex, Boolean) From {
            {Excel.XlBordersIndex.xlEdgeTop, bBorderTop}, {Excel.XlBordersIndex.xlEdgeBottom, bBorderBottom},
            {Excel.XlBordersIndex.xlEdgeLeft, bBorderLeft}, {Excel.XlBordersIndex.xlEdgeRight, bBorderRight},
            {Excel.XlBordersIndex.xlInsideHorizontal, bBordersInternal}, {Excel.XlBordersIndex.xlInsideVertical, bBordersInternal}}
        For Each vSide In vSides
            If vSide.Value Then
                vRange.Borders(vSide.Key).LineStyle = BorderStyle
                vRange.Borders(vSide.Key).Weight = BorderWeight
                vRange.Borders(vSide.Key).Color = BorderColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Whether the range's first cell has this style's number format, font and cell colour (the
    ''' parts that are not transparent).
    ''' </summary>
    Public Function IsApplied(ByVal vRange As Excel.Range) As Boolean
        ' Only the first cell is read, so a range whose other cells differ still counts as styled.
        ' Underline, strikethrough, alignment, orientation, indents, wrap, shrink and borders are
        ' not compared.
        Dim vCell As Excel.Range = vRange.Cells(1, 1)
        If Not bTransNumberFormat AndAlso CStr(vCell.NumberFormat) <> NumberFormat Then Return False
        If Not bTransFontSetting AndAlso CStr(vCell.Font.Name) <> FontName Then Return False
        ' CInt rounds to even, so a 10.5 point font compares equal to a Size of 10.
        If Not bTransFontSize AndAlso CInt(vCell.Font.Size) <> Size Then Return False
        If Not bTransFontStyle AndAlso (CBool(vCell.Font.Bold) <> Bold OrElse CBool(vCell.Font.Italic) <> Italics) Then Return False
        If Not bTransFontColor AndAlso CInt(vCell.Font.Color) <> FontColor Then Return False
        If Not bTransCellColor AndAlso CInt(vCell.Interior.Color) <> CellColor Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The same style, its own object: the style window edits this, not a style the settings share.
    ''' </summary>
    Public Function Copy() As cStyle
        ' Every field is a value type or a string, so the shallow clone shares nothing that can be
        ' changed through the other object.
        Return CType(MemberwiseClone(), cStyle)
    End Function

    ''' <summary>
    ''' Takes the formats of the range's first cell, those Apply gives: the borders on the sides
    ''' where they are drawn, their line from the first such side (else the top). The name, category,
    ''' comments and the parts marked transparent stay.
    ''' </summary>
    Public Sub Capture(ByVal vRange As Excel.Range)
        ' Every part is overwritten whatever the Trans flags say. bBordersInternal is left as it
        ' was.
        Dim vCell As Excel.Range = vRange.Cells(1, 1)
        NumberFormat = CStr(vCell.NumberFormat)
        FontName = CStr(vCell.Font.Name)
        Size = CInt(vCell.Font.Size)
        Bold = CBool(vCell.Font.Bold)
        Italics = CBool(vCell.Font.Italic)
        Underline = CInt(vCell.Font.Underline)
        FontColor = CInt(vCell.Font.Color)
        FontStrikeThrough = CBool(vCell.Font.Strikethrough)
        CellColor = CInt(vCell.Interior.Color)
        ' Alignment and orientation come back as numbers and are stored in the enum fields as they
        ' are.
        HorizontalAlignment = CInt(vCell.HorizontalAlignment)
        VerticalAlignment = CInt(vCell.VerticalAlignment)
        Orientation = CInt(vCell.Orientation)
        Indents = CInt(vCell.IndentLevel)
        ShrinkToFit = CBool(vCell.ShrinkToFit)
        WrapText = CBool(vCell.WrapText)
        ' A side counts as drawn when its line style is anything but xlLineStyleNone.
        Dim vDrawn As Func(Of Excel.XlBordersIndex, Boolean) = Function(vSide) CInt(vCell.Borders(vSide).LineStyle) <> Excel.XlLineStyle.xlLineStyleNone
        bBorderTop = vDrawn(Excel.XlBordersIndex.xlEdgeTop)
        bBorderBottom = vDrawn(Excel.XlBordersIndex.xlEdgeBottom)
        bBorderLeft = vDrawn(Excel.XlBordersIndex.xlEdgeLeft)
        bBorderRight = vDrawn(Excel.XlBordersIndex.xlEdgeRight)
        ' Line details come from the first drawn side in top, bottom, left, right order. With only
        ' left and right drawn, that is the left edge. With none drawn, it is the top edge, whose
        ' style is then xlLineStyleNone.
        Dim vLine As Excel.Border = vCell.Borders({Excel.XlBordersIndex.xlEdgeTop, Excel.XlBordersIndex.xlEdgeBottom, Excel.XlBordersIndex.xlEdgeLeft, Excel.XlBordersIndex.xlEdgeRight}.Where(vDrawn).DefaultIfEmpty(Excel.XlBordersIndex.xlEdgeTop).First())
        BorderStyle = CInt(vLine.LineStyle)
        BorderWeight = CInt(vLine.Weight)
        BorderColor = CInt(vLine.Color)
    End Sub
End Class
