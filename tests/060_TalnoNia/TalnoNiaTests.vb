Imports Microsoft.Office.Interop
Imports Xunit

''' <summary>
''' TalnoNia on the stand-in Excel, loaded as the dispatcher loads a product (iPublic.NewPublic
''' with the two libraries, then NewGlobal).
''' </summary>
<Collection("The product's Excel")>
Public Class TalnoNiaTests
    Private ReadOnly _excel As New Excel.Application()
    Private ReadOnly _sheet As Excel.Worksheet
    Private ReadOnly _global As TalnoNia.iGlobal
    ''' <summary>
    ''' An instance of the constants class is kept because dmLocateSingleRowSel and
    ''' dmLocateNoGroupSel are read through an instance here. The other constants are read from the
    ''' type itself.
    ''' </summary>
    Private ReadOnly _const As New DMVBLibB.iVBLibConst2()

    Public Sub New()
        _excel.Workbooks.Add()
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
    Public Sub ATableGoesToPowerPointAsATableFromTwoRowsAndAsAPictureFromTwoCells()
        ' A single row is refused as a PowerPoint table with dmLocateSingleRowSel but accepted as
        ' a picture. Two rows pass the table check. A single cell fails the picture check with
        ' dmLocateSingleCellSel.
        _sheet.Range("A1:C1").Select()
        Assert.Equal(_const.dmLocateSingleRowSel, _global.TestImportTableAsPptTable())
        Assert.Equal(DMVBLibB.iVBLibConst2.dmLocateOK, _global.TestImportTableAsPicture())

        _sheet.Range("A1:C2").Select()
        Assert.Equal(DMVBLibB.iVBLibConst2.dmLocateOK, _global.TestImportTableAsPptTable())

        _sheet.Range("B2").Select()
        Assert.Equal(DMVBLibB.iVBLibConst2.dmLocateSingleCellSel, _global.TestImportTableAsPicture())
    End Sub

    <Fact>
    Public Sub ARangeIsNoGroupToSendAsAPicture()
        _sheet.Range("A1:B2").Select()
        Assert.Equal(_const.dmLocateNoGroupSel, _global.TestImportGroupAsPicture())
    End Sub

    <Fact>
    Public Sub ARangeSentToPitchFlairAsCsvHasARowPerLineAndNoLineBreakAfterTheLast()
        _sheet.Range("A1").Value = "Year"
        _sheet.Range("B1").Value = "Sales"
        _sheet.Range("A2").Value = "2024"
        _sheet.Range("B2").Value = "12"

        ' ConvertRangeToCsv is shared and takes the range itself. Cells are joined by commas and
        ' rows by Environment.NewLine, with no line break after the last row.
        Assert.Equal("Year,Sales" & Environment.NewLine & "2024,12", TalnoNia.PitchFlair.PitchFlairUtils.ConvertRangeToCsv(_sheet.Range("A1:B2")))
    End Sub

    ''' <summary>An Excel that has the option FormatStaleValues (newer versions only).</summary>
    Public Class StaleValuesExcel
        Inherits Excel.ApplicationClass
        ''' <summary>
        ''' The property starts True so the test can see the product switch it off.
        ''' </summary>
        Public Property FormatStaleValues As Boolean = True
    End Class

    <Fact>
    Public Sub LoadingTheProductSwitchesExcelsStaleValuesOffOnlyOnce()
        ' The HaveUncheckedStaleValues value is deleted first, with False meaning no error if it
        ' is absent, so the product loads as if for the first time.
        Using settings = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
            settings.DeleteValue("HaveUncheckedStaleValues", False)
        End Using
        Dim excel As New StaleValuesExcel()
        Dim ok As Boolean
        Dim product As New TalnoNia.iPublic()
        ' The product is loaded with this Excel subclass so that it finds a FormatStaleValues
        ' property to change.
        product.NewPublic(ok, excel, New DMVBLibB.iVBLibPublic(), New GaldaTro.iXLLibPublic())

        ' The first OnInstantiate turns the option off. After the test turns it back on, the
        ' second OnInstantiate leaves it on, so the switch happens only once until the registry
        ' value is deleted again.
        product.OnInstantiate()
        Assert.False(excel.FormatStaleValues)
        excel.FormatStaleValues = True
        product.OnInstantiate()
        Assert.True(excel.FormatStaleValues)
    End Sub
End Class
