/*
 * Wraps a PowerPoint table Column, reading its width and cell count lazily, once each, and caching
 * the outcome alongside the parent table and zero-based index given at construction. Cell lookups
 * are passed back to the parent CachedTable rather than read from the column. Interop failures are
 * absorbed: the Try methods return false and the properties return null.
 */
using System;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedTableColumn : ICachedTableColumn
    {
        private readonly Column _element;
        private readonly ICachedTable _ctx_parentTable;
        private readonly int? _ctx_index;
        /// <summary>
        /// 0 means unread, 1 means read with a value, and 2 means the read returned null or threw.
        /// There is no retry after leaving 0, and the cell-count state follows the same scheme.
        /// </summary>
        private byte _state_Width;
        private float? _value_Width;
        private byte _state_CellsCount;
        private int? _value_CellsCount;
        public CachedTableColumn(Column element, ICachedTable parentTable = null, int? index = default)
        {
            _element = element;
            _ctx_parentTable = parentTable;
            _ctx_index = index;
        }
        public Column Element
        {
            get { return _element; }
        }
        /// <summary>
        /// Immediate parent table.
        /// </summary>
        public ICachedTable ParentTable
        {
            get
            {
                return _ctx_parentTable;
            }
        }
        /// <summary>
        /// Zero-based column index.
        /// </summary>
        public int? Index
        {
            get
            {
                return _ctx_index;
            }
        }
        public bool TryGetWidth(out float? value)
        {
            if (_state_Width == 0)
            {
                try
                {
                    _value_Width = TableColumnDefinition.Width(_element);
                    // A null width is recorded as a failure, so TryGetWidth returns false both
                    // when no width came back and when the call threw.
                    _state_Width = _value_Width.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Width = 2;
                }
                catch (Exception)
                {
                    _state_Width = 2;
                }
            }
            value = _value_Width;
            return _state_Width == 1;
        }
        public float? Width
        {
            get
            {
                float? __v;
                // The success flag is ignored here; after a failure the cached value is null, and
                // that null is returned.
                TryGetWidth(out __v);
                return __v;
            }
        }
        public bool TryGetCellsCount(out int? value)
        {
            if (_state_CellsCount == 0)
            {
                try
                {
                    _value_CellsCount = TableColumnDefinition.CellsCount(_element);
                    _state_CellsCount = _value_CellsCount.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_CellsCount = 2;
                }
                catch (Exception)
                {
                    _state_CellsCount = 2;
                }
            }
            value = _value_CellsCount;
            return _state_CellsCount == 1;
        }
        public int? CellsCount
        {
            get
            {
                int? __v;
                TryGetCellsCount(out __v);
                return __v;
            }
        }
        /// <summary>
        /// Backlink guard: only obtain ICachedTableCell from the immediate parent CachedTable.
        /// </summary>
        public bool TryGetCells(int index, out ICachedTableCell value)
        {
            value = null;
            // A negative index is refused before the parent is consulted.
            if (index < 0) return false;
            var __parentSelf = _ctx_parentTable as CachedTable;
            // If the parent is null or is not a CachedTable, or this column has no index, no cell
            // can be found and false is returned.
            if (__parentSelf != null && _ctx_index.HasValue)
                return __parentSelf.TryGetCellShared(index, _ctx_index.Value, (ICachedTableColumn)this, out value);
            return false;
        }

    }
}
