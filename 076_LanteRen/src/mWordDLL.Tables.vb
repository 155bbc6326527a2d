Option Explicit On
Option Strict On

Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' A linked table's type as the user's table settings name it (mConst.dmTableType...): its page's
''' layout (standard, two text columns, landscape), large from the layout's column threshold on, and
''' the first column's width each type takes; the Resize Table First Column window's engine.
''' </summary>
Partial Friend Module mWordDLL

    Private ReadOnly gThreshKeys() As String = {mConst.dmRegWordTableStdThresh, mConst.dmRegWordTableTwoColThresh, mConst.dmRegWordTableLandThresh}
    Private ReadOnly gThreshKeysMac() As String = {mConst.dmRegWordTableStdThreshMAC, mConst.dmRegWordTableTwoColThreshMAC, mConst.dmRegWordTableLandThreshMAC}

    ' By table type, 1 to 6.
    Private ReadOnly gFirstColWidthKeys() As String = {mConst.dmRegWordTableStdRegWidth, mConst.dmRegWordTableTwoColRegWidth, mConst.dmRegWordTableLandRegWidth,
        mConst.dmRegWordTableStdLargeWidth, mConst.dmRegWordTableTwoColLargeWidth, mConst.dmRegWordTableLandLargeWidth}

    ''' <summary>
    ''' The table's type in the active document: a table with as many columns as its layout's
    ''' threshold, or more, is large (vLarge: whatever its columns); no threshold set, none is.
    ''' vMac reads the Mac settings.
    ''' </summary>
    Public Function TableType(vTable As Word.Table, vMac As Boolean, vLarge As Boolean) As Integer
        Dim lSetup As Word.PageSetup = mDOM.HostApp.ActiveDocument.PageSetup
        Dim lType As Integer = mConst.dmTableTypeStdReg
        If lSetup.Orientation = Word.WdOrientation.wdOrientLandscape Then
            lType = mConst.dmTableTypeLandReg
        ElseIf lSetup.TextColumns.Count > 1 Then
            lType = mConst.dmTableTypeTwoColReg
        End If
        Dim lThresh As Integer = CInt(mPL.ReadSetting(If(vMac, gThreshKeysMac, gThreshKeys)(lType - 1), Integer.MaxValue))
        If vLarge OrElse vTable.Columns.Count >= lThresh Then lType += mConst.dmTableTypeStdLarge - mConst.dmTableTypeStdReg
        Return lType
    End Function

    ''' <summary>The first column's width in inches that the user's settings give a type of table; 0 unset.</summary>
    Public Function FirstColWidthInches(vTableType As Integer) As Object
        Return mPL.ReadSetting(gFirstColWidthKeys(vTableType - 1), 0)
    End Function

    ''' <summary>The width of the active document's text column, in points (vInInches: in inches).</summary>
    Public Function ActiveTextColumnWidth(vInInches As Boolean) As Single
        Dim lWidth As Single = mDOM.HostApp.ActiveDocument.PageSetup.TextColumns.Width
        Return If(vInInches, mDOM.HostApp.PointsToInches(lWidth), lWidth)
    End Function

    ' The formats of normal and of large tables: padding, vertical padding, header font size,
    ' header row height, body font, font size, bold, italics and body row height.
    Private ReadOnly gNormalTableKeys() As String = {mConst.dmRegNormalTablePadding, mConst.dmRegNormalTableVertPadding, mConst.dmRegNormalTableHeaderFontSize, mConst.dmRegNormalTableHeaderRowHeight,
        mConst.dmRegNormalTableFont, mConst.dmRegNormalTableFontSize, mConst.dmRegNormalTableFontBold, mConst.dmRegNormalTableFontItalics, mConst.dmRegNormalTableBodyRowHeight}
    Private ReadOnly gLargeTableKeys() As String = {mConst.dmRegLargeTablePadding, mConst.dmRegLargeTableVertPadding, mConst.dmRegLargeTableHeaderFontSize, mConst.dmRegLargeTableHeaderRowHeight,
        mConst.dmRegLargeTableFont, mConst.dmRegLargeTableFontSize, mConst.dmRegLargeTableFontBold, mConst.dmRegLargeTableFontItalics, mConst.dmRegLargeTableBodyRowHeight}

    ''' <summary>
    ''' Formats the table as the user's settings format its type (TableType; vLarge: large whatever
    ''' its columns): its cells' font (FormatFont's where unset), the header row's font size and the
    ''' rows' heights in points, the cells' padding and the first column's width where set.
    ''' </summary>
    Public Sub FormatTable(vTable As Word.Table, vLarge As Boolean)
        Dim lType As Integer = TableType(vTable, False, vLarge)
        Dim lKeys() As String = If(lType >= mConst.dmTableTypeStdLarge, gLargeTableKeys, gNormalTableKeys)
        Dim lSet = Function(vIndex As Integer) mPL.ReadSetting(lKeys(vIndex), Nothing)
        For lRow As Integer = 1 To vTable.Rows.Count
            For lCol As Integer = 1 To vTable.Columns.Count
                Dim lRange As Word.Range = vTable.Cell(lRow, lCol).Range
                FormatFont(lRange, CStr(If(lSet(4), "Fenrotix FG")), CSng(If(lSet(5), 10)), CBool(If(lSet(6), False)), CBool(If(lSet(7), False)))
                If lRow = 1 AndAlso lSet(2) IsNot Nothing Then lRange.Font.Size = CSng(lSet(2))
            Next
            Dim lHeight As Object = lSet(If(lRow = 1, 3, 8))
            If lHeight IsNot Nothing Then vTable.Rows(lRow).Height = CSng(lHeight)
        Next
        If lSet(0) IsNot Nothing Then
            vTable.LeftPadding = CSng(lSet(0))
            vTable.RightPadding = CSng(lSet(0))
        End If
        If lSet(1) IsNot Nothing Then
            vTable.TopPadding = CSng(lSet(1))
            vTable.BottomPadding = CSng(lSet(1))
        End If
        Dim lWidth As Double = Convert.ToDouble(FirstColWidthInches(lType))
        If lWidth > 0 Then ResizeFirstColumn(vTable, lWidth, False)
    End Sub

    ''' <summary>
    ''' The table's columns fitted to their text, then its first column given the width its type
    ''' takes where the user's settings give one.
    ''' </summary>
    Public Sub AutoFitTable(vTable As Word.Table)
        For lCol As Integer = 1 To vTable.Columns.Count
            vTable.Columns(lCol).AutoFit()
        Next
        Dim lWidth As Double = Convert.ToDouble(FirstColWidthInches(TableType(vTable, False, False)))
        If lWidth > 0 Then ResizeFirstColumn(vTable, lWidth, False)
    End Sub

    ''' <summary>The table's first column fitted to its text (vAutoFit), else given the width in inches.</summary>
    Public Sub ResizeFirstColumn(vTable As Word.Table, vWidthInches As Double, vAutoFit As Boolean)
        If vAutoFit Then
            vTable.Columns(1).AutoFit()
        Else
            vTable.Columns(1).Width = mDOM.HostApp.InchesToPoints(CSng(vWidthInches))
        End If
    End Sub

End Module
