/*
 * Wraps one legend entry and reads its index once through ChartLegendEntryDefinition.Index,
 * caching either the result or the failure for later calls.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Entities;
using Microsoft.Office.Interop.PowerPoint;
using System;
using System.Runtime.InteropServices;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedChartLegendEntry : ICachedChartLegendEntry
    {
        private readonly LegendEntry _element;
        /// <summary>
        /// 0 until the first read, then 1 when an index was returned, or 2 when the read gave null
        /// or threw; state 2 is never retried.
        /// </summary>
        private byte _state_Index;
        private int? _value_Index;

        public CachedChartLegendEntry(LegendEntry element)
        {
            _element = element;
        }

        public LegendEntry Element
        {
            get { return _element; }
        }

        public bool TryGetIndex(out int? value)
        {
            if (_state_Index == 0)
            {
                try
                {
                    _value_Index = ChartLegendEntryDefinition.Index(_element);
                    _state_Index = _value_Index.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_Index = 2;
                }
                catch (Exception)
                {
                    _state_Index = 2;
                }
            }
            
            value = _value_Index;
            return _state_Index == 1;
        }

        /// <summary>
        /// Returns the cached index or null; an index of 0 is still a value and is returned as
        /// such.
        /// </summary>
        public int? Index
        {
            get
            {
                int? value;
                TryGetIndex(out value);
                return value;
            }
        }
    }
}
