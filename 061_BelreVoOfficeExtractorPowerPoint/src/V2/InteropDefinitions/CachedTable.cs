/*
 * Wraps one PowerPoint table and lazily reads its flags, title, counts and nested objects through
 * TableDefinition, caching each outcome so the table object is queried at most once per property
 * or index. Scalar properties use the same state codes as the other wrappers, while Background and
 * Style are also wrapped in CachedTableBackground and CachedTableStyle, built once. Rows and
 * columns are fetched by index, checked against the cached counts, stored as wrappers that point
 * back to this table, and remembered as missing when they are out of range or unreadable. Cells
 * are shared between the row and column paths through one dictionary keyed by (row, column), so a
 * cell reached from either side yields the same wrapper.
 */
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.InteropDefinitions;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedTable : ICachedTable
    {
        private readonly Table _element;
        /// <summary>
        /// Optional shape that owns the table; it may be null because the constructor defaults it,
        /// and it is only handed back through ParentShape.
        /// </summary>
        private readonly ICachedShape _ctx_parentShape;

        /// <summary>
        /// 0 unread, 1 value present, 2 null or failed; the same codes apply to every _state_ field
        /// in this class.
        /// </summary>
        private byte _state_FirstCol;
        private bool? _value_FirstCol;

        private byte _state_FirstRow;
        private bool? _value_FirstRow;

        private byte _state_HorizBanding;
        private bool? _value_HorizBanding;

        private byte _state_LastCol;
        private bool? _value_LastCol;

        private byte _state_LastRow;
        private bool? _value_LastRow;

        private byte _state_VertBanding;
        private bool? _value_VertBanding;

        private byte _state_Title;
        private string _value_Title;

        private byte _state_Background;
        private TableBackground _value_Background;

        /// <summary>
        /// Guards the Background wrapper so it is built at most once, even if the result is null.
        /// </summary>
        private bool _cacheBuilt_Background;
        private CachedTableBackground _cache_Background;

        private byte _state_Style;
        private TableStyle _value_Style;

        private bool _cacheBuilt_Style;
        private CachedTableStyle _cache_Style;

        /// <summary>
        /// Read state of the row count. TryGetRows depends on it for bounds, so a failed count read
        /// makes every row index fail.
        /// </summary>
        private byte _state_RowsCount;
        private int? _value_RowsCount;


        /// <summary>
        /// Row wrappers by index; only non-null wrappers are ever stored here.
        /// </summary>
        private readonly Dictionary<int, CachedTableRow> _cache_Rows =
            new Dictionary<int, CachedTableRow>();

        /// <summary>
        /// Row indices already found to be out of range or unreadable. It is checked before any
        /// count or interop call, so a repeated miss costs nothing.
        /// </summary>
        private readonly HashSet<int> _missing_Rows =
            new HashSet<int>();

        private byte _state_ColumnsCount;
        private int? _value_ColumnsCount;


        private readonly Dictionary<int, CachedTableColumn> _cache_Columns =
            new Dictionary<int, CachedTableColumn>();

        private readonly HashSet<int> _missing_Columns =
            new HashSet<int>();

        /// <summary>
        /// Shared cell cache for both TryGetCellShared overloads; a null entry records a failed
        /// lookup so it is not retried.
        /// </summary>
        private readonly Dictionary<(int rowIndex, int columnIndex), CachedTableCell> _cellCache_Cells =
            new Dictionary<(int rowIndex, int columnIndex), CachedTableCell>();

        /// <summary>
        /// parentShape defaults to null, so a table can be wrapped without its owning shape.
        /// </summary>
        public CachedTable(Table element, ICachedShape parentShape = null)
        {
            _element = element;
            _ctx_parentShape = parentShape;
        }

        public Table Element
        {
            get { return _element; }
        }

        public ICachedShape ParentShape
        {
            get { return _ctx_parentShape; }
        }

        /// <summary>
        /// Reads the FirstCol flag once; it returns false with null when the read returned null or
        /// threw, and never retries.
        /// </summary>
        public bool TryGetFirstCol(out bool? value)
        {
            if (_state_FirstCol == 0)
            {
                try
                {
                    _value_FirstCol = TableDefinition.FirstCol(_element);
                    _state_FirstCol = _value_FirstCol.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_FirstCol = 2; }
                catch (Exception) { _state_FirstCol = 2; }
            }
            value = _value_FirstCol;
            return _state_FirstCol == 1;
        }

        public bool? FirstCol
        {
            get { TryGetFirstCol(out var __value); return __value; }
        }

        public bool TryGetFirstRow(out bool? value)
        {
            if (_state_FirstRow == 0)
            {
                try
                {
                    _value_FirstRow = TableDefinition.FirstRow(_element);
                    _state_FirstRow = _value_FirstRow.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_FirstRow = 2; }
                catch (Exception) { _state_FirstRow = 2; }
            }
            value = _value_FirstRow;
            return _state_FirstRow == 1;
        }

        public bool? FirstRow
        {
            get { TryGetFirstRow(out var __value); return __value; }
        }

        public bool TryGetHorizBanding(out bool? value)
        {
            if (_state_HorizBanding == 0)
            {
                try
                {
                    _value_HorizBanding = TableDefinition.HorizBanding(_element);
                    _state_HorizBanding = _value_HorizBanding.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_HorizBanding = 2; }
                catch (Exception) { _state_HorizBanding = 2; }
            }
            value = _value_HorizBanding;
            return _state_HorizBanding == 1;
        }

        public bool? HorizBanding
        {
            get { TryGetHorizBanding(out var __value); return __value; }
        }

        public bool TryGetLastCol(out bool? value)
        {
            if (_state_LastCol == 0)
            {
                try
                {
                    _value_LastCol = TableDefinition.LastCol(_element);
                    _state_LastCol = _value_LastCol.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_LastCol = 2; }
                catch (Exception) { _state_LastCol = 2; }
            }
            value = _value_LastCol;
            return _state_LastCol == 1;
        }

        public bool? LastCol
        {
            get { TryGetLastCol(out var __value); return __value; }
        }

        public bool TryGetLastRow(out bool? value)
        {
            if (_state_LastRow == 0)
            {
                try
                {
                    _value_LastRow = TableDefinition.LastRow(_element);
                    _state_LastRow = _value_LastRow.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_LastRow = 2; }
                catch (Exception) { _state_LastRow = 2; }
            }
            value = _value_LastRow;
            return _state_LastRow == 1;
        }

        public bool? LastRow
        {
            get { TryGetLastRow(out var __value); return __value; }
        }

        public bool TryGetVertBanding(out bool? value)
        {
            if (_state_VertBanding == 0)
            {
                try
                {
                    _value_VertBanding = TableDefinition.VertBanding(_element);
                    _state_VertBanding = _value_VertBanding.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_VertBanding = 2; }
                catch (Exception) { _state_VertBanding = 2; }
            }
            value = _value_VertBanding;
            return _state_VertBanding == 1;
        }

        public bool? VertBanding
        {
            get { TryGetVertBanding(out var __value); return __value; }
        }

        public bool TryGetTitle(out string value)
        {
            if (_state_Title == 0)
            {
                try
                {
                    _value_Title = TableDefinition.Title(_element);
                    // A null title is recorded as absent (state 2).
                    _state_Title = (_value_Title != null) ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Title = 2; }
                catch (Exception) { _state_Title = 2; }
            }
            value = _value_Title;
            return _state_Title == 1;
        }

        public string Title
        {
            get { TryGetTitle(out var __value); return __value; }
        }

        public bool TryGetBackground(out TableBackground value)
        {
            if (_state_Background == 0)
            {
                try
                {
                    _value_Background = TableDefinition.Background(_element);
                    _state_Background = (_value_Background != null) ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Background = 2; }
                catch (Exception) { _state_Background = 2; }
            }
            value = _value_Background;
            return _state_Background == 1;
        }

        /// <summary>
        /// Built on first access from TryGetBackground; later calls return the same
        /// CachedTableBackground, or null if the background could not be read.
        /// </summary>
        public ICachedTableBackground Background
        {
            get
            {
                if (!_cacheBuilt_Background)
                {
                    // Set before the read, so a null or failed background is not fetched again.
                    _cacheBuilt_Background = true;
                    if (TryGetBackground(out var __value) && __value != null)
                    {
                        _cache_Background = new CachedTableBackground(__value);
                    }
                }
                return _cache_Background;
            }
        }

        public bool TryGetStyle(out TableStyle value)
        {
            if (_state_Style == 0)
            {
                try
                {
                    _value_Style = TableDefinition.Style(_element);
                    _state_Style = (_value_Style != null) ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Style = 2; }
                catch (Exception) { _state_Style = 2; }
            }
            value = _value_Style;
            return _state_Style == 1;
        }

        /// <summary>
        /// Same one-time wrapping as Background, producing a CachedTableStyle.
        /// </summary>
        public ICachedTableStyle Style
        {
            get
            {
                if (!_cacheBuilt_Style)
                {
                    _cacheBuilt_Style = true;
                    if (TryGetStyle(out var __value) && __value != null)
                    {
                        _cache_Style = new CachedTableStyle(__value);
                    }
                }
                return _cache_Style;
            }
        }

        /// <summary>
        /// The row count is read once, and it bounds every TryGetRows call.
        /// </summary>
        public bool TryGetRowsCount(out int? value)
        {
            if (_state_RowsCount == 0)
            {
                try
                {
                    _value_RowsCount = TableDefinition.RowsCount(_element);
                    _state_RowsCount = _value_RowsCount.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_RowsCount = 2; }
                catch (Exception) { _state_RowsCount = 2; }
            }
            value = _value_RowsCount;
            return _state_RowsCount == 1;
        }

        public int? RowsCount
        {
            get { TryGetRowsCount(out var __value); return __value; }
        }

        /// <summary>
        /// Resolves a row by index, cheapest checks first: negative index, built wrapper, known
        /// miss, count bounds, and only then the interop call.
        /// </summary>
        public bool TryGetRows(int index, out ICachedTableRow value)
        {
            value = null;
            // Negative indices are rejected without being recorded in _missing_Rows.
            if (index < 0) return false;

            if (_cache_Rows.TryGetValue(index, out var __cached))
            {
                value = __cached;
                // Entries are only added when non-null, so a hit here always succeeds.
                return __cached != null;
            }

            if (_missing_Rows.Contains(index)) return false;
            // Without a row count no index can be checked, so the index is marked missing.
            if (!TryGetRowsCount(out var __count) || __count == null)
            {
                _missing_Rows.Add(index);
                return false;
            }

            // E.g. with RowsCount 3, indices 0 to 2 pass and index 3 is recorded as missing.
            if (index >= __count.GetValueOrDefault())
            {
                _missing_Rows.Add(index);
                return false;
            }

            try
            {
                var __obj = TableDefinition.Rows(_element, index);
                if (__obj != null)
                {
                    // The wrapper receives this table and its index, which links the row back to
                    // its parent.
                    var __wrapped =
                            new CachedTableRow(__obj, this, index);
                    _cache_Rows[index] = __wrapped;
                    value = __wrapped;
                    return true;
                }
            }
            catch (System.Runtime.InteropServices.COMException) { }
            catch (Exception) { }
            // Reached when the row object came back null or the call threw; the index is marked
            // missing so it is never fetched again.
            _missing_Rows.Add(index);
            return false;
        }

        public bool TryGetColumnsCount(out int? value)
        {
            if (_state_ColumnsCount == 0)
            {
                try
                {
                    _value_ColumnsCount = TableDefinition.ColumnsCount(_element);
                    _state_ColumnsCount = _value_ColumnsCount.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_ColumnsCount = 2; }
                catch (Exception) { _state_ColumnsCount = 2; }
            }
            value = _value_ColumnsCount;
            return _state_ColumnsCount == 1;
        }

        public int? ColumnsCount
        {
            get { TryGetColumnsCount(out var __value); return __value; }
        }

        /// <summary>
        /// Column counterpart of TryGetRows with the same order of checks, backed by ColumnsCount,
        /// _cache_Columns and _missing_Columns.
        /// </summary>
        public bool TryGetColumns(int index, out ICachedTableColumn value)
        {
            value = null;
            if (index < 0) return false;

            if (_cache_Columns.TryGetValue(index, out var __cached))
            {
                value = __cached;
                return __cached != null;
            }

            if (_missing_Columns.Contains(index)) return false;
            if (!TryGetColumnsCount(out var __count) || __count == null)
            {
                _missing_Columns.Add(index);
                return false;
            }

            // E.g. with ColumnsCount 4, index 4 fails here and index 3 goes on to the interop
            // call.
            if (index >= __count.GetValueOrDefault())
            {
                _missing_Columns.Add(index);
                return false;
            }

            try
            {
                var __obj = TableDefinition.Columns(_element, index);
                if (__obj != null)
                {
                    var __wrapped =
                            new CachedTableColumn(__obj, this, index);
                    _cache_Columns[index] = __wrapped;
                    value = __wrapped;
                    return true;
                }
            }
            catch (System.Runtime.InteropServices.COMException) { }
            catch (Exception) { }
            _missing_Columns.Add(index);
            return false;
        }

        /// <summary>
        /// Used when the caller already holds the row wrapper. Only the column side is resolved
        /// here, through TryGetColumns, which also checks the column index against ColumnsCount.
        /// </summary>
        public bool TryGetCellShared(int rowIndex, int columnIndex, ICachedTableRow rowIndexCache, out ICachedTableCell value)
        {
            var __key = (rowIndex, columnIndex);

            // A stored entry is returned as is. A stored null means an earlier lookup of this cell
            // failed, so it is reported as missing without retrying.
            if (_cellCache_Cells.TryGetValue(__key, out var __cached))
            {
                value = __cached;
                return __cached != null;
            }
            // E.g. with ColumnsCount 4, a call for (1, 5) fails here and stores null under (1, 5),
            // so later calls from either overload also get false.
            if (!TryGetColumns(columnIndex, out var __columnIndexCache) || __columnIndexCache == null)
            {
                _cellCache_Cells[__key] = null;
                value = null;
                return false;
            }
            try
            {
                var __obj = TableDefinition.Cells(_element, rowIndex, columnIndex);
                if (__obj != null)
                {
                    // The cell keeps both the row and column wrappers and its two indices. Because
                    // the dictionary is shared, whichever overload builds a cell first fixes which
                    // wrappers it holds.
                    var __wrapped =
                            new CachedTableCell(__obj, rowIndexCache, __columnIndexCache, rowIndex, columnIndex);
                    _cellCache_Cells[__key] = __wrapped;
                    value = __wrapped;
                    return true;
                }
            }
            catch (System.Runtime.InteropServices.COMException) { }
            catch (Exception) { }
            // After a null read or an exception, caching null marks the cell as missing for both
            // overloads.
            _cellCache_Cells[__key] = null;
            value = null;
            return false;
        }

        /// <summary>
        /// Mirror of the other overload for callers holding the column wrapper: the row is resolved
        /// through TryGetRows, which applies the RowsCount bound and the _missing_Rows set.
        /// </summary>
        public bool TryGetCellShared(int rowIndex, int columnIndex, ICachedTableColumn columnIndexCache, out ICachedTableCell value)
        {
            var __key = (rowIndex, columnIndex);

            if (_cellCache_Cells.TryGetValue(__key, out var __cached))
            {
                value = __cached;
                return __cached != null;
            }
            // A row that fails its bounds or read check stores null for the cell, so the interop
            // cell lookup is skipped now and afterward.
            if (!TryGetRows(rowIndex, out var __rowIndexCache) || __rowIndexCache == null)
            {
                _cellCache_Cells[__key] = null;
                value = null;
                return false;
            }
            try
            {
                var __obj = TableDefinition.Cells(_element, rowIndex, columnIndex);
                if (__obj != null)
                {
                    var __wrapped =
                            new CachedTableCell(__obj, __rowIndexCache, columnIndexCache, rowIndex, columnIndex);
                    _cellCache_Cells[__key] = __wrapped;
                    value = __wrapped;
                    return true;
                }
            }
            catch (System.Runtime.InteropServices.COMException) { }
            catch (Exception) { }
            _cellCache_Cells[__key] = null;
            value = null;
            return false;
        }

    }
}
