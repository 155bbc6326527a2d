/*
 * Contract for a set of output areas that are handled as one. It adds areas, and it flips, shifts
 * or truncates them together. It checks the target cells for bounds, contents, merged cells,
 * circular references and array formulas, then writes to Excel and selects the result.
 */
using System;
using System.Collections.Generic;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.TaskPane.Lib.Excel
{
    /// <summary>
    /// Represents a list of OutputBlocks, and methods for manipulating them together.
    /// </summary>
    public interface IExcelOutputRange
    {
        bool HasContent { get; }
        int Width { get; }
        int Height { get; }

        void AddCellBlock(IExcelOutputArea block);

        void Flip();

        void ShiftPosition(int rowShift, int columnShift);

        Range GenerateRangeObject();

        IExcelOutputRange GetCurrentFormulaRange(bool shift, bool getContents);

        /// <summary>
        /// Returned as IDisposable, so a caller can bracket its writes in a using block.
        /// </summary>
        IDisposable UndoWrapper(string undoText);

        bool SetContentsToExcel();

        void SelectRangeAndActiveCell();

        bool OutOfBounds();

        bool IsTargetAreaClear(IExcelOutputRange ignoreRange);

        /// <summary>
        /// Gives both a bool result and an out message describing the failure. The ignoreRange
        /// cells are left out of the check.
        /// </summary>
        bool IsTargetAreaOkayForOutput(IExcelOutputRange ignoreRange, out string failureMessage);

        bool ContainsCircularReference();

        bool HasInvalidArrayFormula();

        void ClearTargetArea();

        bool HasCellContents(IExcelOutputRange rangeToIgnore);

        bool HasMergedCells(IExcelOutputRange rangeToIgnore);

        IExcelOutputRange GetSmallestRangeInBounds();

        IExcelOutputRange GetTruncatedRange(int maxSize);

        IEnumerator<IExcelOutputArea> GetEnumerator();

        List<string> GetTargetAddresses();

        bool ContainsArrayArea();
    }
}
