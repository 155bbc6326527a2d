/*
 * Wraps one chart axis from the PowerPoint interop library and reads each of its attributes
 * lazily, at most once, through the static ChartAxisDefinition readers. Each attribute has a pair
 * of fields: a byte state and a nullable cached value. A TryGet method does the read on its first
 * call and records whether it produced a value. Every later call is answered from the cache
 * without touching the axis again. The matching property calls the TryGet method and drops its
 * boolean, so callers get null both for a missing value and for a failed read.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Entities;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using Microsoft.Office.Interop.PowerPoint;
using System;
using System.Runtime.InteropServices;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedChartAxis : ICachedChartAxis
    {
        /// <summary>
        /// The wrapped interop axis; it is set once in the constructor, and every reader in this
        /// class queries it.
        /// </summary>
        private readonly Axis _element;
        /// <summary>
        /// Read state for Type, and the rule for every other _state_ field here: 0 means not yet
        /// read, 1 means the read produced a value, 2 means the read returned null or threw. State
        /// 2 is final, so a failing attribute is asked only once.
        /// </summary>
        private byte _state_Type;
        private ChartAxisType? _value_Type;
        private byte _state_AxisGroup;
        private ChartAxisGroup? _value_AxisGroup;
        private byte _state_CategoryType;
        private ChartCategoryType? _value_CategoryType;
        private byte _state_HasTitle;
        private bool? _value_HasTitle;
        private byte _state_AxisTitle;
        /// <summary>
        /// The title is a reference, not a nullable struct, so its state is decided by a null check
        /// rather than HasValue.
        /// </summary>
        private string _value_AxisTitle;
        private byte _state_MinimumScale;
        private double? _value_MinimumScale;
        private byte _state_MaximumScale;
        private double? _value_MaximumScale;
        private byte _state_ScaleType;
        private ChartScaleType? _value_ScaleType;
        private byte _state_ReversePlotOrder;
        private bool? _value_ReversePlotOrder;

        /// <summary>
        /// The element is stored without any check; whatever a reader then does with it is caught
        /// by the TryGet methods.
        /// </summary>
        public CachedChartAxis(Axis element)
        {
            _element = element;
        }

        /// <summary>
        /// Exposes the raw interop axis; reads made through it bypass the cache fields below.
        /// </summary>
        public Axis Element
        {
            get { return _element; }
        }

        /// <summary>
        /// Returns true only when the state is 1. Example: if the first read yields a value, the
        /// state becomes 1 and the method returns true with that value; a later call skips the read
        /// and returns the same pair. If the read yields null, the state becomes 2 and every call
        /// returns false with null.
        /// </summary>
        public bool TryGetType(out ChartAxisType? value)
        {
            if (_state_Type == 0)
            {
                try
                {
                    // The value is assigned before the state is set, so if the reader throws,
                    // _value_Type keeps its initial null and the out value on failure is null.
                    _value_Type = ChartAxisDefinition.Type(_element);
                    _state_Type = _value_Type.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    // COM failures and any other exception end the same way: the attribute is
                    // marked as tried and unavailable, and nothing propagates to the caller.
                    _state_Type = 2;
                }
                catch (Exception)
                {
                    _state_Type = 2;
                }
            }
            
            // This runs on every call, cached or not, so the out parameter always reflects the
            // stored value, which is null in state 2.
            value = _value_Type;
            return _state_Type == 1;
        }

        /// <summary>
        /// For callers that need only the value; the first access may still reach the COM object.
        /// </summary>
        public ChartAxisType? Type
        {
            get
            {
                ChartAxisType? value;
                TryGetType(out value);
                return value;
            }
        }

        /// <summary>
        /// Same one-shot read as TryGetType, for the axis group through
        /// ChartAxisDefinition.AxisGroup.
        /// </summary>
        public bool TryGetAxisGroup(out ChartAxisGroup? value)
        {
            if (_state_AxisGroup == 0)
            {
                try
                {
                    _value_AxisGroup = ChartAxisDefinition.AxisGroup(_element);
                    _state_AxisGroup = _value_AxisGroup.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_AxisGroup = 2;
                }
                catch (Exception)
                {
                    _state_AxisGroup = 2;
                }
            }
            
            value = _value_AxisGroup;
            return _state_AxisGroup == 1;
        }

        public ChartAxisGroup? AxisGroup
        {
            get
            {
                ChartAxisGroup? value;
                TryGetAxisGroup(out value);
                return value;
            }
        }

        /// <summary>
        /// Same cached pattern for the category type; once it fails or yields null, it is not
        /// requested again for this wrapper.
        /// </summary>
        public bool TryGetCategoryType(out ChartCategoryType? value)
        {
            if (_state_CategoryType == 0)
            {
                try
                {
                    _value_CategoryType = ChartAxisDefinition.CategoryType(_element);
                    _state_CategoryType = _value_CategoryType.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_CategoryType = 2;
                }
                catch (Exception)
                {
                    _state_CategoryType = 2;
                }
            }
            
            value = _value_CategoryType;
            return _state_CategoryType == 1;
        }

        public ChartCategoryType? CategoryType
        {
            get
            {
                ChartCategoryType? value;
                TryGetCategoryType(out value);
                return value;
            }
        }

        public bool TryGetHasTitle(out bool? value)
        {
            if (_state_HasTitle == 0)
            {
                try
                {
                    _value_HasTitle = ChartAxisDefinition.HasTitle(_element);
                    _state_HasTitle = _value_HasTitle.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_HasTitle = 2;
                }
                catch (Exception)
                {
                    _state_HasTitle = 2;
                }
            }
            
            value = _value_HasTitle;
            return _state_HasTitle == 1;
        }

        public bool? HasTitle
        {
            get
            {
                bool? value;
                TryGetHasTitle(out value);
                return value;
            }
        }

        /// <summary>
        /// A null title string gives state 2 and false, so it looks the same as a failed read; an
        /// empty string is non-null and counts as a value.
        /// </summary>
        public bool TryGetAxisTitle(out string value)
        {
            if (_state_AxisTitle == 0)
            {
                try
                {
                    _value_AxisTitle = ChartAxisDefinition.AxisTitle(_element);
                    _state_AxisTitle = _value_AxisTitle != null ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_AxisTitle = 2;
                }
                catch (Exception)
                {
                    _state_AxisTitle = 2;
                }
            }
            
            value = _value_AxisTitle;
            return _state_AxisTitle == 1;
        }

        public string AxisTitle
        {
            get
            {
                string value;
                TryGetAxisTitle(out value);
                return value;
            }
        }

        /// <summary>
        /// Minimum and maximum scale are cached independently, so one can succeed while the other
        /// fails. A minimum of 0.0 has a value and returns true; only null or an exception counts
        /// as missing.
        /// </summary>
        public bool TryGetMinimumScale(out double? value)
        {
            if (_state_MinimumScale == 0)
            {
                try
                {
                    _value_MinimumScale = ChartAxisDefinition.MinimumScale(_element);
                    _state_MinimumScale = _value_MinimumScale.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_MinimumScale = 2;
                }
                catch (Exception)
                {
                    _state_MinimumScale = 2;
                }
            }
            
            value = _value_MinimumScale;
            return _state_MinimumScale == 1;
        }

        public double? MinimumScale
        {
            get
            {
                double? value;
                TryGetMinimumScale(out value);
                return value;
            }
        }

        public bool TryGetMaximumScale(out double? value)
        {
            if (_state_MaximumScale == 0)
            {
                try
                {
                    _value_MaximumScale = ChartAxisDefinition.MaximumScale(_element);
                    _state_MaximumScale = _value_MaximumScale.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_MaximumScale = 2;
                }
                catch (Exception)
                {
                    _state_MaximumScale = 2;
                }
            }
            
            value = _value_MaximumScale;
            return _state_MaximumScale == 1;
        }

        public double? MaximumScale
        {
            get
            {
                double? value;
                TryGetMaximumScale(out value);
                return value;
            }
        }

        public bool TryGetScaleType(out ChartScaleType? value)
        {
            if (_state_ScaleType == 0)
            {
                try
                {
                    _value_ScaleType = ChartAxisDefinition.ScaleType(_element);
                    _state_ScaleType = _value_ScaleType.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_ScaleType = 2;
                }
                catch (Exception)
                {
                    _state_ScaleType = 2;
                }
            }
            
            value = _value_ScaleType;
            return _state_ScaleType == 1;
        }

        public ChartScaleType? ScaleType
        {
            get
            {
                ChartScaleType? value;
                TryGetScaleType(out value);
                return value;
            }
        }

        /// <summary>
        /// Same pattern for the reverse-plot-order flag; a stored false is still a value, so the
        /// method returns true with false.
        /// </summary>
        public bool TryGetReversePlotOrder(out bool? value)
        {
            if (_state_ReversePlotOrder == 0)
            {
                try
                {
                    _value_ReversePlotOrder = ChartAxisDefinition.ReversePlotOrder(_element);
                    _state_ReversePlotOrder = _value_ReversePlotOrder.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_ReversePlotOrder = 2;
                }
                catch (Exception)
                {
                    _state_ReversePlotOrder = 2;
                }
            }
            
            value = _value_ReversePlotOrder;
            return _state_ReversePlotOrder == 1;
        }

        public bool? ReversePlotOrder
        {
            get
            {
                bool? value;
                TryGetReversePlotOrder(out value);
                return value;
            }
        }
    }
}
