/*
 * Tests the Excel access layer against a live Excel application. It covers ExcelRangeFormatDirect
 * wrapping a range address, SerializableRangeFormula carrying formula text together with the Excel
 * property it belongs to, and RangeFormatFilter choosing which slots of a range's format array are
 * allowed. Each range test opens a new workbook through NewExcel. It then checks through the
 * application's own Range that the writes reached the sheet.
 */
using System;
using BelreVo.Interop.DMNative;
using DMUtilities.ExcelAccess;
using DMUtilities.ExcelAccess.ExcelCpp;
using DMUtilities.ExcelAccess.ExcelDirect;
using Microsoft.Office.Interop.Excel;
using Xunit;

namespace DMUtilities.Tests
{
    public class ExcelAccessTests
    {
        /// <summary>
        /// Adds a workbook so that range addresses resolve against an active sheet.
        /// </summary>
        private static Application NewExcel()
        {
            var app = new ApplicationClass();
            app.Workbooks.Add();
            return app;
        }

        [Fact]
        public void RangeFormatDirect_ReadsAndWritesTheCellsItWraps()
        {
            var app = NewExcel();
            var format = new ExcelRangeFormatDirect(app, "B2:C4");

            // The two-index indexer is 1-based and relative to the range, so [1,1] is B2 and [2,2]
            // is C3, as the checks on the application's cells confirm.
            format[1, 1].Value = 42.0;
            format[2, 2].NumberFormat = "0.00";

            Assert.Equal("$B$2:$C$4", format.Address);
            Assert.Equal(2, format.Row);
            Assert.Equal(2, format.Column);
            // B2:C4 spans rows 2 to 4 and columns B to C, giving 3 rows and 2 columns, with Row
            // and Column taken from the top-left cell.
            Assert.Equal(3, format.RowCount);
            Assert.Equal(2, format.ColumnCount);
            Assert.Equal(42.0, app.Range["B2"].Value);
            Assert.Equal("0.00", app.Range["C3"].NumberFormat);
            // A single index counts along the first row first. In this two-column range, 2 is C2,
            // not B3.
            Assert.Equal("$C$2", format[2].Address);
        }

        [Fact]
        public void RangeFormatDirect_GivesTheFormulaOfThePropertyItWasMadeFor()
        {
            var app = NewExcel();
            app.Range["A1"].Value = 2.0;
            app.Range["A2"].Formula = "=A1*3";

            var classic = new ExcelRangeFormatDirect(app, "A2");
            // The flag ties each formula to Formula2 or Formula2R1C1 instead of Formula and
            // FormulaR1C1, as the Property checks below show.
            var formula2 = new ExcelRangeFormatDirect(app, "A2", useFormula2Properties: true);

            Assert.True(classic.HasFormula);
            // The formula converts to its text by a cast to string.
            Assert.Equal("=A1*3", (string)classic.Formula);
            Assert.Equal(FormulaProperty.Formula, classic.Formula.Property);
            Assert.Equal(FormulaProperty.Formula2, formula2.Formula.Property);
            Assert.Equal(FormulaProperty.FormulaR1C1, classic.FormulaR1C1.Property);
            Assert.Equal(FormulaProperty.Formula2R1C1, formula2.FormulaR1C1.Property);
        }

        [Fact]
        public void RangeFormatDirect_WritesTheFormulaWithItsPrefix()
        {
            var app = NewExcel();
            app.Range["A1"].Value = 5.0;
            var cell = new ExcelRangeFormatDirect(app, "B1");

            // The prefix is added to both texts. The cell ends with the R1C1 formula, so Formula
            // reads back as =A1*3, not the A1*2 that was passed in.
            cell.SetFormulaAndFormulaR1C1WithPrefix(
                new SerializableRangeFormula("A1*2", FormulaProperty.Formula),
                new SerializableRangeFormula("RC[-1]*3", FormulaProperty.FormulaR1C1), "=");

            Assert.Equal("=RC[-1]*3", app.Range["B1"].FormulaR1C1);
            Assert.Equal("=A1*3", app.Range["B1"].Formula);
            Assert.Equal("=A1*3", (string)cell.Formula);
        }

        [Fact]
        public void RangeFormatDirect_GivesNullForAFillOrWrappingThatDiffersAcrossTheCells()
        {
            var app = NewExcel();
            app.Range["B2"].Interior.Color = 255.0;
            app.Range["B2"].WrapText = true;
            app.Range["B2"].ShrinkToFit = true;

            // Only B2 has the fill, wrap and shrink set. Over B2:C2 each of these mixed properties
            // reads as null, not as B2's value.
            var format = new ExcelRangeFormatDirect(app, "B2:C2");

            Assert.Null(format.Interior.Color);
            Assert.Null(format.WrapText);
            Assert.Null(format.ShrinkToFit);
        }

        [Fact]
        public void SerializableRangeFormula_GoesToAVariantArrayAndBack()
        {
            var formula = new SerializableRangeFormula("=A1+1", FormulaProperty.FormulaR1C1);

            // The array also records the property, since Parse restores FormulaR1C1 from it.
            Array array = formula.ToVariantArray();
            var parsed = SerializableRangeFormula.Parse(array);

            Assert.Equal("=A1+1", array.GetValue((int)RangeFormulaPropertyPositions.Value));
            Assert.Equal("=A1+1", parsed.ToString());
            Assert.Equal(FormulaProperty.FormulaR1C1, parsed.Property);
            // Anything that is not such an array parses to null instead of throwing.
            Assert.Null(SerializableRangeFormula.Parse("not an array"));
        }

        [Fact]
        public void SerializableRangeFormula_PrefixingKeepsTheProperty()
        {
            var formula = new SerializableRangeFormula("A1", FormulaProperty.Formula2);

            // Concatenating a string with a formula gives a formula that keeps Formula2. The
            // original formula is unchanged.
            var prefixed = "=" + formula;

            Assert.Equal("=A1", (string)prefixed);
            Assert.Equal(FormulaProperty.Formula2, prefixed.Property);
            Assert.Equal("A1", formula.ToString());
        }

        [Fact]
        public void RangeFormatFilter_LeastPermissiveAllowsOnlyTheShapeOfTheRange()
        {
            var least = (bool[])RangeFormatFilter.LeastPermissive().ToVariantObject();
            var most = (bool[])RangeFormatFilter.MostPermissive().ToVariantObject();

            // There is one flag per ExcelRangeFormatArrayIndex slot, 25 in all. The least
            // permissive filter sets exactly five, the shape slots checked below.
            Assert.Equal(25, least.Length);
            Assert.All(most, Assert.True);
            Assert.True(least[(int)ExcelRangeFormatArrayIndex.Address]);
            Assert.True(least[(int)ExcelRangeFormatArrayIndex.Borders]);
            Assert.True(least[(int)ExcelRangeFormatArrayIndex.Cells]);
            Assert.True(least[(int)ExcelRangeFormatArrayIndex.Characters]);
            Assert.True(least[(int)ExcelRangeFormatArrayIndex.RowCount]);
            Assert.False(least[(int)ExcelRangeFormatArrayIndex.Font]);
            Assert.Equal(5, Array.FindAll(least, allowed => allowed).Length);
        }

        [Fact]
        public void RangeFormatFilter_RefusesAnIndexOutsideItsSlotsAndHandsOutCopies()
        {
            var filter = RangeFormatFilter.LeastPermissive();

            // Index 25 is one past the last of the 25 slots, so AllowIndex rejects it.
            Assert.Throws<ArgumentOutOfRangeException>(() => filter.AllowIndex((ExcelRangeFormatArrayIndex)25));
            ((bool[])filter.ToVariantObject())[0] = true;
            // Slot 0 was set only in the array returned by the previous call. A new call hands out
            // a fresh copy, which still reads false.
            Assert.False(((bool[])filter.ToVariantObject())[0]);
        }
    }
}
