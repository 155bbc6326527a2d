/*
 * Drives a live Excel instance through the library's wrappers, each test body run inside Sta.Run.
 * The tests cover selecting by address and reading the active cell, undoing a change made under an
 * UndoConnector, restoring switched-off updating and a saved calculation mode, and storing an enum
 * in a workbook property. ExcelFormula is tokenized without Excel, and SpreadsheetHandler should
 * remove only names that no formula, other name or validation rule reaches.
 */
using System.Linq;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OiRemote;
using Microsoft.Office.Interop.Excel;
using Xunit;

namespace BelreVo.Utilities.Office.Tests
{
    public class ExcelHelpersTests
    {
        private static ExcelApplication NewExcel()
        {
            var app = new ApplicationClass();
            app.Workbooks.Add();
            return new ExcelApplication(app);
        }

        [Fact]
        public void ExcelApplication_SelectsRangesByAddressAndReportsTheActiveCell()
        {
            Sta.Run(() =>
            {
                var excel = NewExcel();
                excel.GetRange("B2").Value = 5;

                // Selecting B2:C3 leaves its top-left cell B2 active, so the active cell reads the
                // 5 written above. A two-by-two block is not the whole sheet, so
                // IsSelectedAllCells is false.
                excel.SelectRangeByAddress("Sheet1!B2:C3");

                var selection = (Range)excel.Selection;
                Assert.Equal("$B$2:$C$3", selection.Address[true, true]);
                Assert.Equal(5.0, (double)excel.ActiveCell.Value);
                // With (true, false) the address contains B$2, which is column-relative and
                // row-absolute.
                Assert.Contains("B$2", excel.ActiveCellFullAddress(true, false));
                Assert.False(excel.IsSelectedAllCells);

                // The cell pickers' form ([Book1]Sheet1!$B$2) names its workbook's cell.
                var picked = excel.ActiveCellFullAddress(true, true);
                // Adding a workbook changes the active workbook, so reading 5 back shows the
                // picked address still points into the first one.
                excel.AddWorkbook();
                Assert.Equal(5.0, (double)excel.GetRange(picked).Value);
            });
        }

        [Fact]
        public void UndoConnector_AChangeMadeUnderItIsUndoneByTheExcelLibrarysUndo()
        {
            Sta.Run(() =>
            {
                var excel = NewExcel();
                excel.GetRange("A1").Value = 3;

                using (new UndoConnector(excel, "Paste", excel.GetRange("A1")))
                {
                    excel.GetRange("A1").Value = 4;
                }
                // The undo runs after the using block has disposed the connector, and it takes A1
                // from 4 back to 3.
                DMFactory.Factory.GetUndoRedoController(excel.GetApp()).DMUndo();

                Assert.Equal(3.0, (double)excel.GetRange("A1").Value);
            });
        }

        [Fact]
        public void StateSaverAndSwitches_PutTheApplicationBackAsTheyFoundIt()
        {
            Sta.Run(() =>
            {
                var excel = NewExcel();
                excel.Calculation = XlCalculation.xlCalculationManual;
                var saver = new ExcelStateSaver(excel);

                using (new ExcelDisableUpdatingAndAlerts(excel))
                {
                    Assert.False(excel.ScreenUpdating);
                    Assert.False(excel.DisplayAlerts);
                    // Calculation is changed inside the block to show that the switch puts back
                    // only updating and alerts; the saver's RestoreSavedState is what returns
                    // calculation to manual.
                    excel.Calculation = XlCalculation.xlCalculationAutomatic;
                }

                Assert.True(excel.ScreenUpdating);
                Assert.True(excel.DisplayAlerts);
                saver.RestoreSavedState(excel);
                Assert.Equal(XlCalculation.xlCalculationManual, excel.Calculation);
            });
        }

        private enum Mode : short
        {
            Off = 0,
            On = 1
        }

        [Fact]
        public void WorkbookProperty_KeepsAnEnumInTheWorkbookAndFallsBackToItsDefault()
        {
            Sta.Run(() =>
            {
                var excel = NewExcel();
                // In a new workbook, Get falls back to the default Off until Set writes On.
                var property = new WorkbookEnumProperty.WorkbookProperty<Mode>("BelreVoMode", Mode.Off);

                Assert.Equal(Mode.Off, property.Get(excel));
                property.Set(Mode.On, excel);
                Assert.Equal(Mode.On, property.Get(excel));
            });
        }

        [Fact]
        public void ExcelFormula_SplitsFunctionsArgumentsOperatorsAndOperands()
        {
            // SUM opens a function and A1:B2 sits one level inside it. The minus after the comma
            // is a prefix operator on 3. The empty value falls where the closing parenthesis is, &
            // is concatenation, and x arrives without its quotes as text.
            var tokens = new ExcelFormula("=SUM(A1:B2, -3) & \"x\"").ToList();

            Assert.Equal(new[] { "SUM", "A1:B2", ",", "-", "3", "", "&", "x" },
                         tokens.Where(t => t.Type != ExcelFormulaTokenType.Whitespace).Select(t => t.Value));
            var range = tokens.Single(t => t.Value == "A1:B2");
            Assert.Equal(ExcelFormulaTokenSubtype.Range, range.Subtype);
            Assert.Equal(1, range.Level);
            Assert.Equal(ExcelFormulaTokenType.OperatorPrefix, tokens.Single(t => t.Value == "-").Type);
            Assert.Equal(ExcelFormulaTokenSubtype.Concatenation, tokens.Single(t => t.Value == "&").Subtype);
            Assert.Equal(ExcelFormulaTokenSubtype.Text, tokens.Last().Subtype);
        }

        [Fact]
        public void ExcelFormula_TakesTextThatIsNoFormulaAsOneOperand()
        {
            // Input without a leading equals sign becomes a single text operand.
            var tokens = new ExcelFormula("plain text").ToList();

            Assert.Single(tokens);
            Assert.Equal(ExcelFormulaTokenSubtype.Text, tokens[0].Subtype);
        }

        /// <summary>
        /// A director whose members do nothing and answer null, false or 0, which is enough to
        /// construct SpreadsheetHandler.
        /// </summary>
        private sealed class NoDirector : ICoiDirectorInternal
        {
            public CoiContext Context => null;
            public void PostCoiEvent(ICoiEvent coiEvent) { }
            public bool PostEventIfComponentLoaded(ICoiEvent coiEvent) => false;
            public void SetSetting(string name, object value) { }
            public object GetSetting(string name) => null;
            public int GetActiveWindow() => 0;
        }

        [Fact]
        public void RemoveUnusedNamedRanges_KeepsNamesUsedByAnotherNameOrAValidationRule()
        {
            Sta.Run(() =>
            {
                var app = new ApplicationClass();
                var book = app.Workbooks.Add();
                var sheet = (Worksheet)book.Worksheets[1];
                // Base is used only by Derived, Derived by B1's formula and Choices only by C1's
                // validation list, while Spare is used by nothing, so Spare alone should be
                // removed.
                book.Names.Add("Base", "=Sheet1!$A$1");
                book.Names.Add("Derived", "=Base*2");
                book.Names.Add("Choices", "=Sheet1!$D$1:$D$3");
                book.Names.Add("Spare", "=Sheet1!$E$1");
                sheet.Range["B1"].Formula = "=Derived";
                sheet.Range["C1"].Validation.Add(XlDVType.xlValidateList, Formula1: "=Choices");
                sheet.Range["C1"].Value = "b";

                var result = new SpreadsheetHandler(app, new NoDirector()).RemoveUnusedNamedRanges();

                // The handler's error text is the assertion message, shown if the removal reports
                // failure.
                Assert.True(result.Success, result.Error);
                Assert.Equal(new[] { "Spare" }, result.RemovedNames);
            });
        }
    }
}
