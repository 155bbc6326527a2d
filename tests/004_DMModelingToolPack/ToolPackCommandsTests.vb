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

        DMModelingToolPack.mToolpack.InsertCAGR(_sheet.Range("H2"), _sheet.Range("B2"), _sheet.Range("F2"), 4)

        Assert.Equal("=(F2/B2)^(1/4)-1", CStr(_sheet.Range("H2").Formula))
        Assert.Equal("0.0%", CStr(_sheet.Range("H2").NumberFormat))
    End Sub
End Class
