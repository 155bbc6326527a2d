/*
 * Wraps a PowerPoint table Cell so its shape and borders are read lazily, at most once each,
 * alongside the parent row, parent column and zero-based indices given at construction. A state
 * byte or flag is set on first access, and that outcome, success or failure, is kept for every
 * later call. Any exception from the definition helpers is swallowed and becomes a false return or
 * a null property, so callers must check for null rather than catch interop errors.
 */
using System;
using System.Collections.Generic;
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedTableCell : ICachedTableCell
    {
        private readonly Cell _element;
        private readonly ICachedTableRow _ctx_parentRow;
        private readonly ICachedTableColumn _ctx_parentColumn;
        private readonly int? _ctx_rowIndex;
        private readonly int? _ctx_columnIndex;
        /// <summary>
        /// Read state for the shape. 0 means not yet read, 1 means read and non-null, and 2 means
        /// the read returned null or threw. Once the state leaves 0, the read is never retried.
        /// </summary>
        private byte _state_Shape;
        private Shape _value_Shape;
        /// <summary>
        /// Set before the wrapper is built, so a failed read still counts as built and Shape keeps
        /// returning null instead of retrying.
        /// </summary>
        private bool _cacheBuilt_Shape;
        private CachedShape _cache_Shape;
        private bool _materialized_Borders;
        private IReadOnlyList<CachedCellBorder> _cache_Borders;
        /// <summary>
        /// The context arguments default to null, so a cell created without them reports null for
        /// its parents and indices.
        /// </summary>
        public CachedTableCell(Cell element, ICachedTableRow parentRow = null, ICachedTableColumn parentColumn = null, int? rowIndex = default, int? columnIndex = default)
        {
            _element = element;
            _ctx_parentRow = parentRow;
            _ctx_parentColumn = parentColumn;
            _ctx_rowIndex = rowIndex;
            _ctx_columnIndex = columnIndex;
        }
        public Cell Element
        {
            get { return _element; }
        }
        /// <summary>
        /// Immediate parent table row.
        /// </summary>
        public ICachedTableRow ParentRow
        {
            get
            {
                return _ctx_parentRow;
            }
        }
        /// <summary>
        /// Immediate parent table column.
        /// </summary>
        public ICachedTableColumn ParentColumn
        {
            get
            {
                return _ctx_parentColumn;
            }
        }
        /// <summary>
        /// Zero-based row index within the immediate parent ICachedTable.
        /// </summary>
        public int? RowIndex
        {
            get
            {
                return _ctx_rowIndex;
            }
        }
        /// <summary>
        /// Zero-based column index within the immediate parent ICachedTable.
        /// </summary>
        public int? ColumnIndex
        {
            get
            {
                return _ctx_columnIndex;
            }
        }
        public bool TryGetShape(out Shape value)
        {
            if (_state_Shape == 0)
            {
                try
                {
                    // If the helper throws, this assignment never happens, so the value stays null
                    // while the state becomes 2.
                    _value_Shape = TableCellDefinition.Shape(_element);
                    _state_Shape = _value_Shape == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Shape = 2;
                }
                catch (Exception)
                {
                    _state_Shape = 2;
                }
            }
            value = _value_Shape;
            return _state_Shape == 1;
        }
        public ICachedShape Shape
        {
            get
            {
                if (!_cacheBuilt_Shape)
                {
                    _cacheBuilt_Shape = true;
                    Shape __v;
                    // A CachedShape is created only for a non-null shape, and it receives no
                    // parent context from this cell.
                    if (TryGetShape(out __v) && __v != null)
                        _cache_Shape = new CachedShape(__v);
                }
                return _cache_Shape;
            }
        }
        public IReadOnlyList<ICachedCellBorder> Borders
        {
            get
            {
                if (!_materialized_Borders)
                {
                    // Marked before the read, so a throw leaves the list null for good and the
                    // property returns null, not an empty list.
                    _materialized_Borders = true;
                    try
                    {
                        var __items = TableCellDefinition.Borders(_element);
                        if (__items != null)
                        {
                            var __list = new List<CachedCellBorder>();
                            foreach (var __src in __items)
                            {
                                // Null entries are dropped, so a list position may differ from the
                                // entry's position in the source collection.
                                if (__src == null) continue;
                                __list.Add(new CachedCellBorder(__src));
                            }
                            // Assigned only after the loop finishes, so an exception partway
                            // through leaves no partial list behind.
                            _cache_Borders = __list;
                        }
                    }
                    catch (System.Runtime.InteropServices.COMException)
                    {
                    }
                    catch (Exception)
                    {
                    }
                }
                return _cache_Borders;
            }
        }

    }
}
