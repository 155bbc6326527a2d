/*
 * Reads and clears worksheet autofilters through Excel interop, and reports every outcome as a
 * result object instead of throwing. GetFilter and ClearFilter resolve their target the same way.
 * A non-empty address yields a range and its worksheet; otherwise only the worksheet is looked up.
 * A supplied range limits the work to an autofilter that intersects it. GetFilter walks the
 * autofilter's Filters collection to report each column's state. ClearFilter either removes the
 * whole autofilter or clears chosen columns, after mapping range-relative offsets onto autofilter
 * field numbers.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Autofilter read/clear operations, kept in a separate partial so the core
    /// SpreadsheetHandler.Excel.cs file stays manageable.
    /// </summary>
    public partial class SpreadsheetHandler : ISpreadsheetHandler
    {
        /// <inheritdoc />
        public GetFilterResult GetFilter(RangeReferenceAddress address)
        {
            // Any failure, including an address that can't be resolved, is logged and returned as
            // an error result rather than thrown.
            try
            {
                // A null address or an empty Address string means the whole worksheet: the range
                // stays null, and the intersection check below is skipped.
                bool hasRange = !string.IsNullOrEmpty(address?.Address);
                Range range = hasRange ? GetRangeFromReferenceAddress(address) : null;
                Worksheet worksheet = hasRange ? range.Worksheet : GetWorksheetFromReferenceAddress(address);

                if (!worksheet.AutoFilterMode)
                {
                    return new GetFilterResult(false, null, null, null);
                }

                Range autoFilterRange = worksheet.AutoFilter.Range;

                // If a range was requested, ignore autofilters that don't touch it.
                if (range != null && _excelInteropApp.Intersect(range, autoFilterRange) == null)
                {
                    return new GetFilterResult(false, null, null, null);
                }

                string rangeAddress = autoFilterRange.Address[false, false, XlReferenceStyle.xlA1];
                Filters filters = worksheet.AutoFilter.Filters;
                List<ColumnFilterInfo> columns = new List<ColumnFilterInfo>();
                int activeFilterCount = 0;

                // Filters is 1-based, and columnOffset is the column's position within the
                // autofilter range, not its sheet column. For example, with an autofilter on
                // B1:D10, column C is reported as offset 2.
                for (int columnOffset = 1; columnOffset <= filters.Count; columnOffset++)
                {
                    // If reading one column fails, that column is dropped from the list while the
                    // other columns are still reported, so the offsets in the list can have gaps.
                    try
                    {
                        Filter filter = filters[columnOffset];
                        if (!filter.On)
                        {
                            columns.Add(new ColumnFilterInfo(columnOffset, false, null));
                            continue;
                        }
                        activeFilterCount++;

                        string criteria = null;
                        try
                        {
                            // Criteria1 is a string for a single condition and an object array for
                            // a multi-value selection. The array is joined with ", " after nulls
                            // are dropped, so {"=A", "=B"} becomes "=A, =B".
                            object raw = filter.Criteria1;
                            if (raw is string singleCriteria)
                            {
                                criteria = singleCriteria;
                            }
                            else if (raw is object[] criteriaArray)
                            {
                                criteria = string.Join(", ",
                                    criteriaArray.Where(c => c != null).Select(c => c.ToString()));
                            }
                            else
                            {
                                // Dynamic typing: interop COM exposes Criteria1 as object.
                                criteria = ((dynamic)raw)?.ToString();
                            }
                        }
                        catch
                        {
                            // The column still counts as active and is reported with this
                            // placeholder instead of its criteria.
                            criteria = "Complex filter";
                        }

                        columns.Add(new ColumnFilterInfo(columnOffset, true, criteria));
                    }
                    catch
                    {
                        // Skip columns that don't expose filter data.
                    }
                }

                // activeFilterCount counts only the columns whose filter is on, while columns also
                // holds entries for the inactive ones.
                return new GetFilterResult(true, rangeAddress, activeFilterCount, columns);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error getting filter:", ex);
                return new GetFilterResult(ex.Message);
            }
        }

        /// <inheritdoc />
        public ClearFilterResult ClearFilter(RangeReferenceAddress address, ClearFilterOptions options = null)
        {
            try
            {
                // This runs inside the try, so a busy or edit-mode Excel comes back as a failed
                // result carrying the exception message.
                ThrowIfBusyOrInEditMode(new ExcelApplication(_excelInteropApp));

                bool hasRange = !string.IsNullOrEmpty(address?.Address);
                Range range = hasRange ? GetRangeFromReferenceAddress(address) : null;
                Worksheet worksheet = hasRange ? range.Worksheet : GetWorksheetFromReferenceAddress(address);

                int[] columnOffsets = options?.ColumnOffsets;
                // With no offsets, the whole autofilter is removed. The call returns success even
                // when the sheet had no autofilter or the autofilter didn't touch the requested
                // range.
                if (columnOffsets == null || columnOffsets.Length == 0)
                {
                    if (worksheet.AutoFilterMode)
                    {
                        // If a range was requested, ignore autofilters that don't touch it.
                        if (range == null || _excelInteropApp.Intersect(range, worksheet.AutoFilter.Range) != null)
                        {
                            worksheet.AutoFilterMode = false;
                        }
                    }

                    return new ClearFilterResult(true, null);
                }

                // Offsets count from a range's first column, so clearing specific columns can't
                // work from a worksheet alone.
                if (range == null)
                {
                    return new ClearFilterResult(
                        false,
                        "A range address is required to clear specific columns by offset.");
                }

                // A single-row range has no data rows of its own, so use its current
                // region to target the table being filtered.
                if (range.Rows.Count == 1)
                {
                    range = range.CurrentRegion;
                }

                // CurrentRegion can itself be a single row, for example a header with empty cells
                // below it, and then there is nothing to clear.
                if (range.Rows.Count < 2)
                {
                    return new ClearFilterResult(
                        false,
                        $"Cannot clear a column filter on '{range.Address[false, false, XlReferenceStyle.xlA1]}': the range has no data rows.");
                }

                // Every offset is checked before anything is cleared, so one bad value fails the
                // call with no column changed. Valid offsets run from 1 to the range's column
                // count.
                foreach (int columnOffset in columnOffsets)
                {
                    if (columnOffset < 1 || columnOffset > range.Columns.Count)
                    {
                        return new ClearFilterResult(
                            false,
                            $"columnOffset {columnOffset} is outside the range '{range.Address[false, false, XlReferenceStyle.xlA1]}', " +
                            $"which has {range.Columns.Count} column(s).");
                    }
                }

                // With no autofilter touching the range there is nothing to clear.
                if (!worksheet.AutoFilterMode || _excelInteropApp.Intersect(range, worksheet.AutoFilter.Range) == null)
                {
                    return new ClearFilterResult(true, null);
                }

                Range autoFilterRange = worksheet.AutoFilter.Range;
                foreach (int columnOffset in columnOffsets)
                {
                    // Offsets count from the range's first column; map them onto the autofilter.
                    int field = range.Column + columnOffset - autoFilterRange.Column;
                    // Example: for range C1:E10, offset 2 targets column D. If the autofilter
                    // starts at column B, field = 3 + 2 - 2 = 3. Offsets that land outside the
                    // autofilter's columns are skipped without an error.
                    if (field >= 1 && field <= autoFilterRange.Columns.Count)
                    {
                        // Calling AutoFilter with only a field number and no criteria removes that
                        // column's filter and leaves the autofilter and its other columns in
                        // place.
                        autoFilterRange.AutoFilter(field);
                    }
                }

                return new ClearFilterResult(true, null);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error clearing filter:", ex);
                return new ClearFilterResult(false, ex.Message);
            }
        }
    }
}
