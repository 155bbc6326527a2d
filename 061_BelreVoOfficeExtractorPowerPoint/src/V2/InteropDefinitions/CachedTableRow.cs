/*
 * Wraps a PowerPoint table Row, reading its height and cell count lazily, once each, and caching
 * the result alongside the parent table and zero-based index given at construction. Cell lookups
 * are passed back to the parent CachedTable rather than read from the row. Failed or null reads
 * are stored as failures, so the Try methods return false and the properties return null.
 */
using System;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedTableRow : ICachedTableRow
    {
        private readonly Row _element;
        private readonly ICachedTable _ctx_parentTable;
        private readonly int? _ctx_index;
        /// <summary>
        /// 0 means unread, 1 means read with a value, and 2 means the read returned null or threw.
        /// Once set, the state is not reset, and the cell-count state uses the same scheme.
        /// </summary>
        private byte _state_Height;
        private float? _value_Height;
        private byte _state_CellsCount;
        private int? _value_CellsCount;
        public CachedTableRow(Row element, ICachedTable parentTable = null, int? index = default)
        {
            _element = element;
            _ctx_parentTable = parentTable;
            _ctx_index = index;
        }
        public Row Element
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
        /// Zero-based row index.
        /// </summary>
        public int? Index
        {
            get
            {
                return _ctx_index;
            }
        }
        public bool TryGetHeight(out float? value)
        {
            if (_state_Height == 0)
            {
                try
                {
                    _value_Height = TableRowDefinition.Height(_element);
                    // A missing height and a thrown exception both end in state 2, so they cannot
                    // be told apart later.
                    _state_Height = _value_Height.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Height = 2;
                }
                catch (Exception)
                {
                    _state_Height = 2;
                }
            }
            value = _value_Height;
            return _state_Height == 1;
        }
        public float? Height
        {
            get
            {
                float? __v;
                // Returns whatever was cached, which is null whenever the read failed.
                TryGetHeight(out __v);
                return __v;
            }
        }
        public bool TryGetCellsCount(out int? value)
        {
            if (_state_CellsCount == 0)
            {
                try
                {
                    _value_CellsCount = TableRowDefinition.CellsCount(_element);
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
            // Negative indices stop here without touching the parent.
            if (index < 0) return false;
            var __parentSelf = _ctx_parentTable as CachedTable;
            // A null or non-CachedTable parent, or a row without an index, makes the lookup return
            // false.
            if (__parentSelf != null && _ctx_index.HasValue)
                return __parentSelf.TryGetCellShared(_ctx_index.Value, index, (ICachedTableRow)this, out value);
            return false;
        }

    }
}
