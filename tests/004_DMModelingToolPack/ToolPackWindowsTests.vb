Imports Microsoft.Office.Interop
Imports Xunit

''' <summary>
''' The work the tool pack's ratio driver window runs on OK, and the views of its replicate and product build-up windows, on the stand-in Excel.
''' </summary>
Public Class ToolPackWindowsTests
    Private ReadOnly _excel As New Excel.Application()
    Private ReadOnly _sheet As Excel.Worksheet

    Public Sub New()
        _excel.Workbooks.Add()
        _sheet = CType(_excel.ActiveSheet, Excel.Worksheet)
    End Sub

    <Fact>
    Public Sub ARatioDriverInsertsTheRatiosUnderTheLineItemAndTakesEachPeriodAsItsBaseTimesTheRatio()
        _sheet.Range("C2").Value = 100
        _sheet.Range("C3").Value = 30
        _sheet.Range("A4").Value = "Next line item"

        ' 30 over 100 gives a ratio of 0.3. A new labelled row 4 is inserted under the line item,
        ' pushing A4 to A5, and each period of D3:E3 becomes its base in row 2 times its ratio in
        ' row 4.
        DMModelingToolPack.mToolpack.AddRatioDriver(_sheet.Range("D3:E3"), _sheet.Range("D2:E2"), Nothing, 0, 1, "Cost % of sales")

        Assert.Equal("Next line item", CStr(_sheet.Range("A5").Value))
        Assert.Equal("Cost % of sales", CStr(_sheet.Range("A4").Value))
        Assert.Equal(0.3, CDbl(_sheet.Range("E4").Value), 9)
        Assert.Equal("=D2*D4", CStr(_sheet.Range("D3").Formula))
        Assert.Equal("=E2*E4", CStr(_sheet.Range("E3").Formula))
    End Sub

    <Fact>
    Public Sub TheReplicateAndProductBuildupViewsShipInTheAddIn()
        Dim assembly = GetType(DMModelingToolPack.mToolpack).Assembly
        ' WPF compiles each XAML window to BAML under the assembly's g.resources with lowercased
        ' keys, so a view that ships in the add-in shows up as a .baml entry.
        Using reader As New System.Resources.ResourceReader(assembly.GetManifestResourceStream("DMModelingToolPack_NET.g.resources"))
            Dim views = reader.Cast(Of System.Collections.DictionaryEntry)().Select(Function(entry) CStr(entry.Key)).ToList()
            Assert.Contains("replicate.baml", views)
            Assert.Contains("fproductbuildup.baml", views)
        End Using
    End Sub
End Class
