Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports Extensibility
Imports LanteRen
Imports Xunit
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' What the add-in's smaller WPF windows (which Mono lacks) run under them: Resize Table First
''' Column's width for the selected table's type (its start) and its OK; the formats the selected
''' tables take from the table settings (AutoFormat, AutoFit); with the add-in connected to the
''' stand-in Word as Office connects it.
''' </summary>
<Collection("Word")>
Public Class WordWindowsTests
    Inherits ConnectedWord

    <Fact>
    Public Sub ResizeTableFirstColumnStartsAtTheWidthOfTheTablesTypeAndGivesItOrFitsTheText()
        Try
            mPL.WriteSetting(mConst.dmRegWordTableLandThresh, "3")
            mPL.WriteSetting(mConst.dmRegWordTableLandLargeWidth, "1.5")
            _document.PageSetup.Orientation = Word.WdOrientation.wdOrientLandscape
            Dim large As Word.Table = _document.Tables.Add(_document.Range(20, 20), 2, 3)
            Dim regular As Word.Table = _document.Tables.Add(_document.Range(0, 0), 2, 2)
            Assert.Equal(mConst.dmTableTypeLandReg, mWordDLL.TableType(regular, False, False))
            Dim inches As Double = Convert.ToDouble(mWordDLL.FirstColWidthInches(mWordDLL.TableType(large, False, False)))

            mWordDLL.ResizeFirstColumn(large, inches, False)
            Assert.Equal(108.0F, large.Columns(1).Width)
            large.Cell(1, 1).Range.Text = "Region"
            mWordDLL.ResizeFirstColumn(large, inches, True)
            Assert.InRange(large.Columns(1).Width, 20.0F, 100.0F)
        Finally
            mPL.WriteSetting(mConst.dmRegWordTableLandThresh, "")
            mPL.WriteSetting(mConst.dmRegWordTableLandLargeWidth, "")
        End Try
    End Sub

    ''' <summary>
    ''' AutoFormat Table: the selected table takes the normal tables' settings (the font's own
    ''' defaults where unset), AutoFormat Large Table the large tables'; a format not set stays.
    ''' </summary>
    <Fact>
    Public Sub TheSelectedTableTakesTheFormatsOfItsTypeFromTheSettings()
        Dim table As Word.Table = _document.Tables.Add(_document.Range(20, 20), 2, 2)
        Try
            mPL.WriteSetting(mConst.dmRegNormalTableFont, "Arial")
            mPL.WriteSetting(mConst.dmRegNormalTableHeaderFontSize, "12")
            mPL.WriteSetting(mConst.dmRegNormalTablePadding, "2")
            mPL.WriteSetting(mConst.dmRegNormalTableBodyRowHeight, "14")
            mPL.WriteSetting(mConst.dmRegLargeTableFontSize, "8")
            Assert.False(_global.AutoFormatTable())
            _word.Selection.SetRange(20, 20)

            Assert.True(_global.AutoFormatTable())
            Assert.Equal(("Arial", 12.0F, 10.0F), (table.Cell(2, 1).Range.Font.Name, table.Cell(1, 1).Range.Font.Size, table.Cell(2, 1).Range.Font.Size))
            Assert.Equal((2.0F, 0.0F, 0.0F, 14.0F), (table.LeftPadding, table.TopPadding, table.Rows(1).Height, table.Rows(2).Height))
            _global.AutoFormatLargeTable()
            Assert.Equal(("Fenrotix FG", 8.0F), (table.Cell(2, 1).Range.Font.Name, table.Cell(2, 1).Range.Font.Size))
        Finally
            For Each setting In {mConst.dmRegNormalTableFont, mConst.dmRegNormalTableHeaderFontSize, mConst.dmRegNormalTablePadding, mConst.dmRegNormalTableBodyRowHeight, mConst.dmRegLargeTableFontSize}
                mPL.WriteSetting(setting, "")
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Manage Version (WPF fManageVersions, followed through the code) starts at the version the
    ''' document keeps and keeps the one its OK gives; it is no link record to clean up.
    ''' </summary>
    <Fact>
    Public Sub TheDocumentKeepsTheVersionTheManageVersionWindowGives()
        Assert.Null(mWordLink.DocVersion(_document))

        mWordLink.SetDocVersion(_document, "Draft 2", True, False)
        _global.CleanUpDocProps(_document)

        Dim version As XElement = mWordLink.DocVersion(_document)
        Assert.Equal(("Draft 2", "true", "false"), (version.Value, version.@Visible, version.@AllPages))
    End Sub

    <Fact>
    Public Sub AutoFitFitsTheSelectedTablesColumnsToTheirTextAndTheFirstToItsTypesWidth()
        Dim table As Word.Table = _document.Tables.Add(_document.Range(20, 20), 2, 2)
        table.Cell(1, 2).Range.Text = "Sales"
        _word.Selection.SetRange(20, 20)
        Try
            mPL.WriteSetting(mConst.dmRegWordTableStdRegWidth, "1.5")

            _global.AutoFitTableStep2()

            Assert.Equal(108.0F, table.Columns(1).Width)
            Assert.InRange(table.Columns(2).Width, 20.0F, 100.0F)
        Finally
            mPL.WriteSetting(mConst.dmRegWordTableStdRegWidth, "")
        End Try
    End Sub
End Class
