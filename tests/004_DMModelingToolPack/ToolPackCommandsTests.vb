Imports Microsoft.Office.Interop
Imports Xunit

''' <summary>
''' The tool pack's own work behind its windows, on the stand-in Excel.
''' </summary>
Public Class ToolPackCommandsTests
    Private ReadOnly _excel As New Excel.Application()
    Private ReadOnly _sheet As Excel.Worksheet

    Public Sub New()
        _excel.Workbooks.Add()
        _sheet = CType(_excel.ActiveSheet, Excel.Worksheet)
    End Sub

    <Fact>
    Public Sub TheCAGRGrowsTheStartValueToTheEndValueOverThePeriods()
        _sheet.Range("B2").Value = 100
        _sheet.Range("F2").Value = 200

        ' Over 4 periods from 100 to 200, the formula gives (200/100)^(1/4)-1, about 0.1892, which
        ' the 0.0% format shows as 18.9%.
        DMModelingToolPack.mToolpack.InsertCAGR(_sheet.Range("H2"), _sheet.Range("B2"), _sheet.Range("F2"), 4)

        Assert.Equal("=(F2/B2)^(1/4)-1", CStr(_sheet.Range("H2").Formula))
        Assert.Equal("0.0%", CStr(_sheet.Range("H2").NumberFormat))
    End Sub

    <Fact>
    Public Sub AGrowthDriverInsertsTheRatesUnderTheLineItemAndGrowsEachPeriodByItsRate()
        _sheet.Range("B2").Value = 100
        _sheet.Range("C2").Value = 110
        _sheet.Range("A3").Value = "Next line item"

        ' B2 to C2 is 10% growth. The driver inserts a rate row under row 2, pushing A3 to A4, and
        ' fills D3:F3 with 0.1. Each period becomes the previous one times one plus its rate, so
        ' D2 is C2*(1+D3).
        DMModelingToolPack.mToolpack.AddGrowthDriver(_sheet.Range("D2:F2"), 1)

        Assert.Equal("Next line item", CStr(_sheet.Range("A4").Value))
        Assert.Equal(0.1, CDbl(_sheet.Range("F3").Value), 9)
        Assert.Equal("0.0%", CStr(_sheet.Range("D3").NumberFormat))
        Assert.Equal("=C2*(1+D3)", CStr(_sheet.Range("D2").Formula))
        Assert.Equal("=E2*(1+F3)", CStr(_sheet.Range("F2").Formula))
    End Sub
End Class
