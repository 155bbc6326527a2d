/*
 * Wraps an Excel Borders collection behind IExcelBordersFormat, turns its untyped properties into
 * nullable numbers, and hands out wrappers for single edges through the indexer. Every setter
 * ignores null, so assigning null leaves the current Excel value unchanged.
 */
using Microsoft.Office.Interop.Excel;
using DMUtilities.ExcelAccess.Base;
using EvtaTra.Utilities.ExtensionMethods;

namespace DMUtilities.ExcelAccess.ExcelDirect
{
    internal class ExcelBordersFormatDirect : IExcelBordersFormat
    {
        private readonly Borders _borders;

        public ExcelBordersFormatDirect(Borders borders)
        {
            _borders = borders;
        }

        public int? ColorIndex
        {
            get => TypeExtensions.ParseToNullable<int>(_borders.ColorIndex);
            set {
                if (value != null) {
                    _borders.ColorIndex = (int) value;
                }
            }
        }

        public int? LineStyle
        {
            // The unboxing cast throws InvalidCastException if the boxed value is neither an int
            // nor null.
            get => (int?) _borders.LineStyle;
            set
            {
                if (value != null) {
                    // The value is known to be non-null here, so boxing it hands Excel a plain
                    // int.
                    _borders.LineStyle = value;
                }
            }
        }

        public int? Weight
        {
            get => (int?) _borders.Weight;
            set
            {
                if (value != null) {
                    _borders.Weight = value;
                }
            }
        }

        public double? Color
        {
            get => TypeExtensions.ParseToNullable<double>(_borders.Color);
            set
            {
                if (value != null) {
                    _borders.Color = (double) value;
                }
            }
        }

        /// <summary>
        /// Each access builds a new wrapper around the edge that Excel returns for that index, and
        /// nothing is cached.
        /// </summary>
        public IExcelBorderFormat this[XlBordersIndex index] => new ExcelBorderFormatDirect(_borders[index]);
    }
}
