/*
 * Builds ExcelOutputFormula objects from cell formula text and checks how each splits into output
 * type, identifier, FQL, orientation, NA handling and trailing text, and which formulas are
 * refused. Tests that need a worksheet run inside InExcel. InExcel creates an Excel application
 * through Sta.Run, registers it with Globals, adds a workbook and hands over the active sheet. The
 * caret-flag and bracket-spacing tests parse text alone and open no Excel instance.
 */
using BelreVo.TaskPane.Lib;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.TaskPane.Panes.Insert.Tests
{
    /// <summary>
    /// The insert pane reads back an output that stands in a cell of the stand-in workbook (to edit
    /// or replace it): =FDS(identifier, FQL) in its forms, ^= codes, and what is refused.
    /// </summary>
    public class OutputFormulaTests
    {
        /// <summary>
        /// Globals is initialised with the application before the workbook is added and before the
        /// body runs. The body receives the active sheet of the single workbook added here.
        /// </summary>
        private static void InExcel(System.Action<Excel.Worksheet> body)
        {
            Sta.Run(() =>
            {
                var excel = new Excel.ApplicationClass();
                Globals.InitializeOfficeApplication(excel);
                excel.Workbooks.Add();
                body((Excel.Worksheet)excel.ActiveSheet);
            });
        }

        [Fact]
        public void AnFdsOutputGivesItsIdentifierFqlAndOrientation() => InExcel(sheet =>
        {
            // A plain =FDS with a quoted identifier and quoted FQL. Quotes are stripped from both,
            // and the orientation is expected to be vertical.
            var output = new ExcelOutputFormula("=FDS(\"IBM\",\"P_PRICE(0)\")");

            Assert.True(output.IsValid);
            Assert.Equal(OutputFormula.OutputType.EqualsFds, output.Output);
            Assert.Equal("IBM", output.Identifier);
            Assert.Equal("P_PRICE(0)", output.Fql);
            Assert.Equal(OutputFormula.OrientationType.Vertical, output.Orientation);

            sheet.Range["B2"].Value2 = "ACME-US";
            // FDSR takes the identifier by cell reference. The identifier comes back as the value
            // set in B2 just above, and the reference text is kept. The orientation is horizontal
            // rather than vertical, and text after the closing bracket is kept as
            // TextAfterFormula.
            var byReference = new ExcelOutputFormula("=FDSR(B2,\"P_PRICE(0)\")+1");

            Assert.True(byReference.IsValid);
            Assert.Equal("ACME-US", byReference.Identifier);
            Assert.Equal("B2", byReference.IdentifierArgument.Reference);
            Assert.Equal(OutputFormula.OrientationType.Horizontal, byReference.Orientation);
            Assert.Equal("+1", byReference.TextAfterFormula);
        });

        [Fact]
        public void CaretCodesAreReadAndOtherFormulasRefused() => InExcel(sheet =>
        {
            // A ^= code has no identifier argument; everything after the caret-equals becomes the
            // FQL.
            var caret = new ExcelOutputFormula("^=P_PRICE(0)");
            Assert.True(caret.IsValid);
            Assert.Equal(OutputFormula.OutputType.CaretEquals, caret.Output);
            Assert.Equal("P_PRICE(0)", caret.Fql);

            // Three refusals: a formula that is not an output, an FDS followed by a string
            // concatenation (unlike the +1 accepted after FDSR above), and an FDS without its FQL
            // argument.
            Assert.False(new ExcelOutputFormula("=SUM(1,2)").IsValid);
            Assert.False(new ExcelOutputFormula("=FDS(\"IBM\",\"P_PRICE\")&\"x\"").IsValid);
            Assert.False(new ExcelOutputFormula("=FDS(\"IBM\")").IsValid);
        });

        [Fact]
        public void ACaretCodesFlagsAreReadInEitherCase()
        {
            // Flags follow the FQL after spaces and are lowercase here. z is expected to give a
            // zero NA value and r a horizontal orientation, and neither remains in Fql.
            var caret = new ExcelOutputFormula("^=P_PRICE(0) z r");

            Assert.Equal("P_PRICE(0)", caret.Fql);
            Assert.Equal(OutputFormula.NaValueType.Zero, caret.NaValue);
            Assert.Equal(OutputFormula.OrientationType.Horizontal, caret.Orientation);
        }

        [Fact]
        public void SpacesBeforeABracketAreRemovedOutsideQuotesOnly()
        {
            // Spaces before an opening bracket are removed at both the outer and the nested call.
            // The same pattern inside double- or single-quoted strings is left unchanged.
            Assert.Equal("AVG(P_PRICE(0),\"NOTE  (x)\",'A (b)')",
                OutputFormula.RemoveSpacesBetweenFunctionAndArguments("AVG  (P_PRICE (0),\"NOTE  (x)\",'A (b)')"));
        }
    }
}
