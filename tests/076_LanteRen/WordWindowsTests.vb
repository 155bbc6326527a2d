Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports Extensibility
Imports LanteRen
Imports Xunit
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' What the add-in's smaller WPF windows (which Mono lacks) run under them: Resize Table First
''' Column's width for the selected table's type (its start) and its OK, with the add-in connected
''' to the stand-in Word as Office connects it.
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
End Class
