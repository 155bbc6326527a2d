Imports Microsoft.Office.Interop
Imports Xunit

''' <summary>
''' The Excel side of presentation linking as the dispatcher hands it on (PresLinkDispatcher is
''' TalnoNia's iGlobal): sources located, read and closed for PowerPoint and Word, the selection and
''' print areas as landmarks, and the menu's table and colour tools, on the stand-in workbook.
''' </summary>
<Collection("The product's Excel")>
Public Class LinkSourceTests
    ''' <summary>
    ''' Each test class builds its own Excel application. The xUnit collection attribute keeps the
    ''' classes that share "The product's Excel" from running their tests in parallel.
    ''' </summary>
    Private ReadOnly _excel As New Excel.Application()
    Private ReadOnly _book As Excel.Workbook
    Private ReadOnly _sheet As Excel.Worksheet
    Private ReadOnly _global As TalnoNia.iGlobal

    ''' <summary>
    ''' The order of steps matters. The workbook must exist before ActiveSheet is read. The Excel
    ''' library is initialised on that same application before it goes to NewPublic along with a new
    ''' VB library. NewPublic reports success through ok, which is asserted before NewGlobal, so a
    ''' failed load stops the test here.
    ''' </summary>
    Public Sub New()
        _book = _excel.Workbooks.Add()
        _sheet = CType(_excel.ActiveSheet, Excel.Worksheet)
        Dim xlLib As New GaldaTro.iXLLibPublic()
        xlLib.Init(_excel)
        Dim ok As Boolean
        Dim product As New TalnoNia.iPublic()
        product.NewPublic(ok, _excel, New DMVBLibB.iVBLibPublic(), xlLib)
        Assert.True(ok)
        _global = product.NewGlobal()
    End Sub

    <Fact>
    Public Sub ALinkedRangeIsFoundByItsLandmarkBeforeItsAddressAndItsTextRead()
        _sheet.Range("C3").Value = "Revenue"
        ' The name points at C3, while the address passed below is A1. An AddrActual of C3
        ' therefore shows that the landmark was tried before the address.
        _book.Names.Add("Sales", "=" & _sheet.Name & "!$C$3")

        Dim vFound As DMVBLibB.iSrcLM = _global.LocateSourceRangeA(_book.Name, _book.Path, "", "", "Sales", "Sales", _sheet.Name & "!A1", "", True, 0, False)
        Assert.Equal(DMVBLibB.iVBLibConst2.dmLocateOK, vFound.LocateResult)
        Assert.Equal(_sheet.Name & "!C3", vFound.AddrActual)
        Assert.Equal("Revenue", _global.GetCellText(_book.Name, vFound.AddrActual, _book.Path, ""))

        ' Neither the name Gone nor the sheet NoSheet exists, so the range lookup fails at
        ' landmark level. A workbook that cannot be found fails earlier, with dmLocateFileNA from
        ' the file-level locate.
        Dim vGone As DMVBLibB.iSrcLM = _global.LocateSourceRangeA(_book.Name, _book.Path, "", "", "Gone", "Gone", "NoSheet!A1", "", True, 0, False)
        Assert.Equal(DMVBLibB.iVBLibConst2.dmLocateLandmarkNA, vGone.LocateResult)
        Dim vNoFile As DMVBLibB.iSrcFile = _global.LocateSourceFileA("Missing.xlsx", "/nowhere", "", True)
        Assert.Equal(DMVBLibB.iVBLibConst2.dmLocateFileNA, vNoFile.LocateResultFileLevel)
    End Sub

    <Fact>
    Public Sub ASelectedTableLeavesOutBlankRowsAndColumnsAndTabsItsLinesForATabbedTable()
        _sheet.Range("A1").Value = "Year"
        _sheet.Range("C1").Value = "Sales"
        _sheet.Range("A3").Value = "2024"
        _sheet.Range("C3").Value = "12"
        ' Row 2 and column B are left blank so that the table built from A1:C3 shows which blank
        ' lines are dropped.
        _sheet.Range("A1:C3").Select()

        ' The resulting AddrActual keeps the full selection A1:C3. SourceData is an array of rows,
        ' and here it holds only two rows of two cells: blank row 2 and blank column B are left
        ' out, giving {"2024", "12"} as the second row.
        Dim vTable As DMVBLibB.iSrcLM = _global.BuildTableSrcLMVar(1, 1)
        Assert.Equal(_sheet.Name & "!A1:C3", vTable.AddrActual)
        Dim vCells As String()() = vTable.SourceData
        Assert.Equal(2, vCells.Length)
        Assert.Equal({"2024", "12"}, vCells(1))

        ' In this form SourceData is a flat string array with one tab-joined line per row. Blank
        ' column B is kept here, which gives two tabs between Year and Sales. Blank row 2 is still
        ' missing, so there are two lines.
        Dim vTabbed As DMVBLibB.iSrcLM = _global.BuildTableSrcLMVar(1, 0, "", True)
        Assert.Equal({"Year" & vbTab & vbTab & "Sales", "2024" & vbTab & vbTab & "12"}, CType(vTabbed.SourceData, String()))
    End Sub

    <Fact>
    Public Sub EachSheetsPrintAreaIsALandmark()
        ' A sheet-scoped Print_Area name, which Excel treats as that sheet's print area.
        _book.Names.Add(_sheet.Name & "!Print_Area", "=" & _sheet.Name & "!$A$1:$D$20")

        ' The one sheet with a print area yields a single landmark. Its address is written without
        ' the dollar signs of the name's formula, and it is typed as an Excel-ranges source.
        Dim vLMs As DMVBLibB.iSrcLMs = _global.SheetPrintAreaSrcLMsVar()
        Dim vAll = vLMs.Cast(Of DMVBLibB.iSrcLM)().ToList()
        Assert.Single(vAll)
        Assert.Equal(_sheet.Name & "!A1:D20", vAll(0).AddrActual)
        Assert.Equal(DMVBLibB.iVBLibConst2.dmSrcFileTypeXLRanges, vAll(0).FileType)
    End Sub

    <Fact>
    Public Sub ARangeGoesIntoAnOpenChartWorkbooksDataFromA1()
        _sheet.Range("B2").Value = 5
        _sheet.Range("C2").Value = 7
        ' A second workbook acts as the chart's data workbook and is passed to the copy by name.
        Dim vChartData As Excel.Workbook = _excel.Workbooks.Add()
        Dim vAddr As String = ""

        ' vAddr is filled by reference with where the data landed. The two cells B2:C2 arrive at
        ' A1:B1 of the first sheet, keeping their one-row, two-column shape. The value 7 from C2
        ' lands in B1.
        Assert.Equal(DMVBLibB.iVBLibConst2.dmLocateOK, _global.CopyOpenRangeToChartWkb(_book.Name, _sheet.Name & "!B2:C2", _book.Path, "", vChartData.Name, vAddr))
        Dim vDataSheet As Excel.Worksheet = vChartData.Worksheets(1)
        Assert.Equal(vDataSheet.Name & "!A1:B1", vAddr)
        Assert.Equal(7.0, CDbl(vDataSheet.Range("B1").Value))
    End Sub

    <Fact>
    Public Sub ClosingASourceSetsAlertsBackAndClosesItAndItsBlankWorkbook()
        Dim vSource As Excel.Workbook = _excel.Workbooks.Add()
        Dim vBlank As Excel.Workbook = _excel.Workbooks.Add()
        ' The count is taken after both workbooks are added, so a drop of exactly two shows that
        ' the source and the blank workbook both closed.
        Dim vCount As Integer = _excel.Workbooks.Count
        ' Alerts are switched off first, so the assertion after the call shows that CloseSource
        ' turned them back on.
        _excel.DisplayAlerts = False

        _global.CloseSource(vSource.Name, vBlank.Name, 0, True, False, False, False)
        Assert.True(_excel.DisplayAlerts)
        Assert.Equal(vCount - 2, _excel.Workbooks.Count)
    End Sub

    <Fact>
    Public Sub ACellIsTextAndNoChartIsAPicture()
        _sheet.Range("A1:B2").Select()
        ' A two-by-two selection is refused as a cell with dmLocateRangeSel, and a single cell
        ' passes. With no chart selected, the chart check answers dmLocateNoChartSel.
        Assert.Equal(DMVBLibB.mConst.dmLocateRangeSel, _global.TestImportCellAsText())
        _sheet.Range("B2").Select()
        Assert.Equal(DMVBLibB.iVBLibConst2.dmLocateOK, _global.TestImportCellAsText())
        Assert.Equal(DMVBLibB.mConst.dmLocateNoChartSel, _global.TestImportChartAsPicture())
    End Sub

    <Fact>
    Public Sub AColourGivenIsAppliedAndKeptForTheNextTime()
        _sheet.Range("A1:B2").Select()
        ' A colour given is applied to the selection and remembered. The later call without an
        ' argument applies the remembered 255 to D4.
        _global.ApplyFillColor(255)
        _sheet.Range("D4").Select()
        _global.ApplyFillColor()
        Assert.Equal(255.0, CDbl(_sheet.Range("A1").Interior.Color))
        Assert.Equal(255.0, CDbl(_sheet.Range("D4").Interior.Color))
    End Sub

    <Fact>
    Public Sub RowHeadersOverSeveralColumnsComeIntoTheFirstIndented()
        _sheet.Range("A1").Value = "Revenue"
        _sheet.Range("B2").Value = "Product"
        _sheet.Range("C2").Value = 10
        ' The selection spans two header columns: A1 holds the upper header and B2 the one beneath
        ' it. C2 holds a data value outside the selection.
        _sheet.Range("A1:B2").Select()

        ' After consolidation, B2's header moves into A2 at indent level 1 and B2 is left empty.
        ' The data in C2 stays where it was, and A1 keeps indent 0.
        _global.ConsolidateRowHeaders()
        Assert.Equal("Product", CStr(_sheet.Range("A2").Value))
        Assert.Equal(1, CInt(_sheet.Range("A2").IndentLevel))
        Assert.Equal("", CStr(_sheet.Range("B2").Text))
        Assert.Equal(10.0, CDbl(_sheet.Range("C2").Value))
        Assert.Equal(0, CInt(_sheet.Range("A1").IndentLevel))
    End Sub
End Class
