/*
 * Reads an Excel range's formulas once and keeps one RangeFormula per cell for lookup by index. A
 * single-cell range keeps the retrieved formula whole. A larger range has its value array
 * unpacked, and each element keeps the same property. A read failure is logged and leaves the list
 * empty, after which the indexer returns an empty formula for any index.
 */
using System;
using System.Collections.Generic;
using BelreVo.Interop.DMNative;
using EvtaTra.Utilities;
using Microsoft.Office.Interop.Excel;
using XlReferenceStyle = Microsoft.Office.Interop.Excel.XlReferenceStyle;
using BelreVo.Utilities.Office.Excel;

namespace DMUtilities.ExcelAccess
{
    public class Formulas
    {
        private readonly List<RangeFormula> _formulaList;

        public Formulas(Range range, FormulaProperty formulaProperty = FormulaProperty.FormulaR1C1)
        {
            _formulaList = new List<RangeFormula>();
            try {
                RangeFormula rangeFormula = range.RetrieveRangeFormula(formulaProperty);
                if (range.Count == 1) {
                    _formulaList.Add(rangeFormula);
                    return;
                }

                // foreach over a multidimensional array varies the last index fastest, so a
                // two-dimensional array is listed row by row.
                foreach (object value in (Array) rangeFormula.Value)
                {
                    var formulaRange = new RangeFormula(value, rangeFormula.Property);
                    _formulaList.Add(formulaRange);
                }
            } catch (Exception e) {
                Logger.LogError($"Failed to get formula array from range: {range.Address[Type.Missing, Type.Missing, XlReferenceStyle.xlA1, Type.Missing, Type.Missing]}", e);
            }
        }

        public RangeFormula this[int index]
        {
            get {
                try {
                    return _formulaList.Count == 0 ? new RangeFormula("", 0) : _formulaList[index];
                } catch (Exception e) {
                    Logger.LogError($"Failed to get formula at index: {index}", e);
                    throw;
                }
            }
        }
    }
}
