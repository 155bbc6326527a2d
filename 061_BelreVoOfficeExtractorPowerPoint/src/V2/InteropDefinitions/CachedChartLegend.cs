/*
 * Wraps one chart legend from the PowerPoint interop library. Its position and layout flag are
 * cached with the same read-once state fields used by the other cached chart wrappers. Its entry
 * list is built once into CachedChartLegendEntry wrappers. Reads go through ChartLegendDefinition,
 * and failures are swallowed and remembered, not retried.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Entities;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using Microsoft.Office.Interop.PowerPoint;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using PptInterop = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedChartLegend : ICachedChartLegend
    {
        private readonly PptInterop.Legend _element;

        public CachedChartLegend(PptInterop.Legend element)
        {
            _element = element;
        }

        public PptInterop.Legend Element
        {
            get { return _element; }
        }

        /// <summary>
        /// 0 means unread, 1 means a value was read, 2 means a null result or an exception; only
        /// state 0 leads to a call to ChartLegendDefinition.Position.
        /// </summary>
        private byte _state_Position;
        private ChartLegendPosition? _value_Position;
        public bool TryGetPosition(out ChartLegendPosition? value)
        {
            if (_state_Position == 0)
            {
                try
                {
                    _value_Position = ChartLegendDefinition.Position(_element);
                    _state_Position = _value_Position.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_Position = 2;
                }
                catch (Exception)
                {
                    _state_Position = 2;
                }
            }
            
            value = _value_Position;
            return _state_Position == 1;
        }

        public ChartLegendPosition? Position
        {
            get
            {
                ChartLegendPosition? value;
                TryGetPosition(out value);
                return value;
            }
        }

        private byte _state_IncludeInLayout;
        private bool? _value_IncludeInLayout;
        /// <summary>
        /// Same read-once pattern as TryGetPosition; a stored false is a value, so the method
        /// returns true with false.
        /// </summary>
        public bool TryGetIncludeInLayout(out bool? value)
        {
            if (_state_IncludeInLayout == 0)
            {
                try
                {
                    _value_IncludeInLayout = ChartLegendDefinition.IncludeInLayout(_element);
                    _state_IncludeInLayout = _value_IncludeInLayout.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_IncludeInLayout = 2;
                }
                catch (Exception)
                {
                    _state_IncludeInLayout = 2;
                }
            }
            
            value = _value_IncludeInLayout;
            return _state_IncludeInLayout == 1;
        }

        public bool? IncludeInLayout
        {
            get
            {
                bool? value;
                TryGetIncludeInLayout(out value);
                return value;
            }
        }

        /// <summary>
        /// This flag is set before the read is attempted, so a throw while fetching or enumerating
        /// entries still counts as done, and the list is never rebuilt.
        /// </summary>
        private bool _materialized_Entries;
        private IReadOnlyList<CachedChartLegendEntry> _cache_Entries;
        /// <summary>
        /// Returns null when the definition yields null or any step throws. Returns an empty list
        /// when it yields no non-null items, and otherwise one wrapper per non-null entry, in
        /// enumeration order. A List of the concrete type is returned as the interface element type
        /// through IReadOnlyList covariance.
        /// </summary>
        public IReadOnlyList<ICachedChartLegendEntry> Entries
        {
            get 
            {
                if (!_materialized_Entries)
                {
                    _materialized_Entries = true;
                    try
                    {
                        IEnumerable<LegendEntry> _value;
                        _value = ChartLegendDefinition.Entries(_element);
                        
                        if (_value != null)
                        {
                            var _list = new List<CachedChartLegendEntry>();
                            // Enumeration runs inside the try, so an exception midway drops the
                            // partly built list and the cache stays null.
                            foreach (LegendEntry _item in _value)
                            {
                                if (_item != null)
                                {
                                    _list.Add(new CachedChartLegendEntry(_item));
                                }
                            }
                            
                            _cache_Entries = _list;
                        }
                    }
                    catch (COMException)
                    {
                    }
                    catch (Exception)
                    {
                    }
                }

                // Later calls return this same list instance, so the entry wrappers and their own
                // caches are shared across callers.
                return _cache_Entries;
            }
        }
    }
}
