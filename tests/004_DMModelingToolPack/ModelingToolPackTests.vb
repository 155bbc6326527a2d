Imports System.Collections.ObjectModel
Imports Microsoft.Office.Interop
Imports Xunit

''' <summary>
''' The modeling tool pack on the stand-in Excel, loaded as the dispatcher loads a product
''' (iPublic.NewPublic with the two libraries).
''' </summary>
Public Class ModelingToolPackTests
    Private ReadOnly _excel As New Excel.Application()
    Private ReadOnly _sheet As Excel.Worksheet

    Public Sub New()
        _excel.Workbooks.Add()
        _sheet = CType(_excel.ActiveSheet, Excel.Worksheet)
        Dim xlLib As New GaldaTro.iXLLibPublic()
        Dim ok As Boolean
        ' NewPublic reports success through ok, which is passed by reference. Call is needed to
        ' run a method on a New expression as a statement.
        Call New DMModelingToolPack.iPublic().NewPublic(ok, _excel, New DMVBLibB.iVBLibPublic(), xlLib)
        Assert.True(ok)
    End Sub

    <Fact>
    Public Sub ALookupTableChoosesTheCaseTheTriggerNamesAndFeedsTheLineItem()
        _sheet.Range("B2:D2").Value = 1
        _sheet.Range("B3:D3").Value = 2
        _sheet.Range("A1").Value = 2

        ' B6 is the table's corner and there are 2 cases. Row 6 links to the first case (B2:D2),
        ' row 7 to the row under it, and row 8 picks between them by CHOOSE on trigger A1. The
        ' line item B10:D10 links to row 8, so A1 holding 2 makes each period take row 7.
        DMModelingToolPack.mToolpack.AddLookupTable(_sheet.Range("B6"), 2, _sheet.Range("B2:D2"), _sheet.Range("A1"), _sheet.Range("B10:D10"))

        Assert.Equal("=B2", CStr(_sheet.Range("B6").Formula))
        Assert.Equal("=D3", CStr(_sheet.Range("D7").Formula))
        Assert.Equal("=CHOOSE($A$1,C6,C7)", CStr(_sheet.Range("C8").Formula).Replace("[Book1]Sheet1!", ""))
        Assert.Equal("=D8", CStr(_sheet.Range("D10").Formula))
    End Sub

    <Fact>
    Public Sub TheLookupTablesGuessLinksEachCaseWithoutACellToTheRowUnderThePreviousCase()
        Dim cases As New ObservableCollection(Of DMModelingToolPack.LookupTableCase) From {
            New DMModelingToolPack.LookupTableCase("Base", 0, True, "B2:D2"),
            New DMModelingToolPack.LookupTableCase("Upside", 1),
            New DMModelingToolPack.LookupTableCase("Downside", 2)}

        ' Only Base has a cell, so each later case is guessed one row below the one before: Upside
        ' in row 3 and Downside in row 4. ranges is read one-based, so Item(2) is Upside, while
        ' cases(2) is zero-based and is Downside.
        Dim ranges = DMModelingToolPack.mToolpack.GuessLookupTableCases(cases)

        Assert.Equal(3, ranges.Count())
        Assert.Equal("$B$3:$D$3", CType(ranges.Item(2), Excel.Range).Address)
        Assert.Equal("'Sheet1'!$B$4:$D$4", cases(2).CellRef)
        Assert.True(cases(2).LinkToCell)
        ' A lone case with no cell leaves nothing to guess from, and the answer is Nothing.
        Assert.Null(DMModelingToolPack.mToolpack.GuessLookupTableCases({New DMModelingToolPack.LookupTableCase("Base")}))
    End Sub

    <Fact>
    Public Sub RemovingACaseRenumbersTheCasesAfterIt()
        Dim cases As New ObservableCollection(Of DMModelingToolPack.LookupTableCase)
        For i = 0 To 3
            cases.Add(New DMModelingToolPack.LookupTableCase("Case " & (i + 1), i))
        Next

        ' RemoveCommand takes the whole collection as its parameter, so it can take out Case 2 and
        ' renumber the Index of the later cases from 1.
        cases(1).RemoveCommand.Execute(cases)

        Assert.Equal({"Case 1", "Case 3", "Case 4"}, cases.Select(Function(c) c.CaseName).ToArray())
        Assert.Equal({0, 1, 2}, cases.Select(Function(c) c.Index).ToArray())
    End Sub
End Class
