/*
 * Wraps one PowerPoint Chart COM object and reads each of its properties lazily, once, through the
 * static ChartDefinition helpers, caching the result so later reads do not go back to COM. Each
 * scalar property has a TryGet method that records whether the read worked and a plain property
 * that returns the cached value or null. The title, legend, plot area and chart area are fetched
 * as raw COM objects and then wrapped, at most once each, in their own cached wrapper classes. The
 * axes become a list of CachedChartAxis wrappers on first access. A read that fails or returns
 * null is remembered and never retried for the life of the instance.
 */
#pragma warning disable CS0162
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;
    using global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
    using global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using Microsoft.Office.Interop.PowerPoint;

    public sealed class CachedChart : global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedChart
    {
        /// <summary>
        /// The wrapped COM chart; every read in this class passes it to a ChartDefinition helper,
        /// and Element returns it unchanged.
        /// </summary>
        private readonly global::Microsoft.Office.Interop.PowerPoint.Chart _element;
        /// <summary>
        /// Optional context from whoever creates the wrapper; within this class it is only stored
        /// and returned by ParentShape, and no other member reads it.
        /// </summary>
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedShape _ctx_parentShape;
        /// <summary>
        /// Each property keeps a pair of fields. The state byte is 0 when not yet read, 1 when read
        /// with a non-null value, and 2 when the read threw or returned null. The nullable field
        /// holds what was read and is always null when the state is 2.
        /// </summary>
        private byte _state_ChartType;
        private System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ChartType> _value_ChartType;
        private byte _state_ChartStyle;
        private System.Nullable<int> _value_ChartStyle;
        private byte _state_HasTitle;
        private System.Nullable<bool> _value_HasTitle;
        private byte _state_HasLegend;
        private System.Nullable<bool> _value_HasLegend;
        private byte _state_HasDataTable;
        private System.Nullable<bool> _value_HasDataTable;
        private byte _state_Elevation;
        private System.Nullable<int> _value_Elevation;
        private byte _state_Rotation;
        private System.Nullable<int> _value_Rotation;
        private byte _state_Perspective;
        private System.Nullable<int> _value_Perspective;
        private byte _state_BarShape;
        private System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ChartBarShape> _value_BarShape;
        private byte _state_PlotBy;
        private System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.RowCol> _value_PlotBy;
        private byte _state_DisplayBlanksAs;
        private System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.DisplayBlanksAs> _value_DisplayBlanksAs;
        private byte _state_ShowDataLabelsOverMaximum;
        private System.Nullable<bool> _value_ShowDataLabelsOverMaximum;
        private byte _state_ChartGroupCount;
        private System.Nullable<int> _value_ChartGroupCount;
        /// <summary>
        /// The reference-typed members use the same state byte but cache the raw COM object. Each
        /// also has a build flag and a wrapper field for the object its public property hands out.
        /// </summary>
        private byte _state_Title;
        private global::Microsoft.Office.Interop.PowerPoint.ChartTitle _value_Title;
        /// <summary>
        /// Set once the Title getter has tried to build its wrapper, whether or not that worked, so
        /// the wrapper is created at most once.
        /// </summary>
        private bool _cacheBuilt_Title;
        private global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedChartTitle _cache_Title;
        private byte _state_Legend;
        private global::Microsoft.Office.Interop.PowerPoint.Legend _value_Legend;
        private bool _cacheBuilt_Legend;
        private global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedChartLegend _cache_Legend;
        private byte _state_PlotArea;
        private global::Microsoft.Office.Interop.PowerPoint.PlotArea _value_PlotArea;
        private bool _cacheBuilt_PlotArea;
        private global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedChartPlotArea _cache_PlotArea;
        private byte _state_ChartArea;
        private global::Microsoft.Office.Interop.PowerPoint.ChartArea _value_ChartArea;
        private bool _cacheBuilt_ChartArea;
        private global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedChartArea _cache_ChartArea;
        /// <summary>
        /// Becomes true on the first read of Axes, before the helper runs, so a failing axis read
        /// is not repeated; _cache_Axes stays null in that case.
        /// </summary>
        private bool _materialized_Axes;
        private global::System.Collections.Generic.IReadOnlyList<global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedChartAxis> _cache_Axes;

        /// <summary>
        /// parentShape defaults to null, so a chart can be wrapped without shape context. No COM
        /// call happens here; every read waits until a property is first accessed.
        /// </summary>
        public CachedChart(global::Microsoft.Office.Interop.PowerPoint.Chart element, global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedShape parentShape = null)
        {
            this._element = element;
            this._ctx_parentShape = parentShape;
        }

        /// <summary>
        /// Gives callers the raw COM chart so they can read members this wrapper does not cache.
        /// </summary>
        public global::Microsoft.Office.Interop.PowerPoint.Chart Element => this._element;
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedShape ParentShape => this._ctx_parentShape;

        /// <summary>
        /// Reads the chart type through ChartDefinition.ChartType on the first call only, and later
        /// calls return the cached result. Returns true only when that first read produced a
        /// non-null value.
        /// </summary>
        public bool TryGetChartType(out System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ChartType> value)
        {
            // State 0 is the only case that reaches COM, so a value cached here does not follow
            // later edits to the chart.
            if (this._state_ChartType == 0)
            {
                // The state becomes 2 both when the helper returns null and when it throws, so
                // callers cannot tell an absent value from a failed read; either way the read is
                // not attempted again.
                try { this._value_ChartType = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.ChartType(this._element); this._state_ChartType = (this._value_ChartType == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_ChartType = 2; }
                catch (global::System.Exception) { this._state_ChartType = 2; }
            }
            // With state 2 this hands back null, because the value was either set to null or never
            // assigned.
            value = this._value_ChartType;
            return this._state_ChartType == 1;
        }
        /// <summary>
        /// Drops the success flag, so null here covers both a failed read and a helper that
        /// returned null.
        /// </summary>
        public System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ChartType> ChartType { get { System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ChartType> _r; this.TryGetChartType(out _r); return _r; } }

        /// <summary>
        /// Same read-once pattern using ChartDefinition.ChartStyle. For example, if the helper
        /// returns 201, the state becomes 1 and this returns true with 201; every later call
        /// returns 201 without another COM call.
        /// </summary>
        public bool TryGetChartStyle(out System.Nullable<int> value)
        {
            if (this._state_ChartStyle == 0)
            {
                try { this._value_ChartStyle = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.ChartStyle(this._element); this._state_ChartStyle = (this._value_ChartStyle == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_ChartStyle = 2; }
                catch (global::System.Exception) { this._state_ChartStyle = 2; }
            }
            value = this._value_ChartStyle;
            return this._state_ChartStyle == 1;
        }
        public System.Nullable<int> ChartStyle { get { System.Nullable<int> _r; this.TryGetChartStyle(out _r); return _r; } }

        /// <summary>
        /// A false from the helper is still a non-null value, so the state becomes 1 and this
        /// returns true with value false. Only a null or an exception makes the method itself
        /// return false.
        /// </summary>
        public bool TryGetHasTitle(out System.Nullable<bool> value)
        {
            if (this._state_HasTitle == 0)
            {
                try { this._value_HasTitle = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.HasTitle(this._element); this._state_HasTitle = (this._value_HasTitle == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_HasTitle = 2; }
                catch (global::System.Exception) { this._state_HasTitle = 2; }
            }
            value = this._value_HasTitle;
            return this._state_HasTitle == 1;
        }
        public System.Nullable<bool> HasTitle { get { System.Nullable<bool> _r; this.TryGetHasTitle(out _r); return _r; } }

        /// <summary>
        /// A true return with value false means the chart reports no legend, while a false return
        /// means the flag could not be read at all.
        /// </summary>
        public bool TryGetHasLegend(out System.Nullable<bool> value)
        {
            if (this._state_HasLegend == 0)
            {
                try { this._value_HasLegend = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.HasLegend(this._element); this._state_HasLegend = (this._value_HasLegend == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_HasLegend = 2; }
                catch (global::System.Exception) { this._state_HasLegend = 2; }
            }
            value = this._value_HasLegend;
            return this._state_HasLegend == 1;
        }
        public System.Nullable<bool> HasLegend { get { System.Nullable<bool> _r; this.TryGetHasLegend(out _r); return _r; } }

        /// <summary>
        /// Same pattern for the data table flag; the out value is null whenever the method returns
        /// false.
        /// </summary>
        public bool TryGetHasDataTable(out System.Nullable<bool> value)
        {
            if (this._state_HasDataTable == 0)
            {
                try { this._value_HasDataTable = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.HasDataTable(this._element); this._state_HasDataTable = (this._value_HasDataTable == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_HasDataTable = 2; }
                catch (global::System.Exception) { this._state_HasDataTable = 2; }
            }
            value = this._value_HasDataTable;
            return this._state_HasDataTable == 1;
        }
        public System.Nullable<bool> HasDataTable { get { System.Nullable<bool> _r; this.TryGetHasDataTable(out _r); return _r; } }

        /// <summary>
        /// If the helper throws a COMException on the first call, the state becomes 2 and this
        /// returns false with null. A second call returns the same result without calling the
        /// helper again, even if the chart could now be read.
        /// </summary>
        public bool TryGetElevation(out System.Nullable<int> value)
        {
            if (this._state_Elevation == 0)
            {
                try { this._value_Elevation = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.Elevation(this._element); this._state_Elevation = (this._value_Elevation == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_Elevation = 2; }
                catch (global::System.Exception) { this._state_Elevation = 2; }
            }
            value = this._value_Elevation;
            return this._state_Elevation == 1;
        }
        public System.Nullable<int> Elevation { get { System.Nullable<int> _r; this.TryGetElevation(out _r); return _r; } }

        /// <summary>
        /// Rotation follows the identical read-once rule, so only the first call can reach
        /// ChartDefinition.Rotation.
        /// </summary>
        public bool TryGetRotation(out System.Nullable<int> value)
        {
            if (this._state_Rotation == 0)
            {
                try { this._value_Rotation = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.Rotation(this._element); this._state_Rotation = (this._value_Rotation == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_Rotation = 2; }
                catch (global::System.Exception) { this._state_Rotation = 2; }
            }
            value = this._value_Rotation;
            return this._state_Rotation == 1;
        }
        public System.Nullable<int> Rotation { get { System.Nullable<int> _r; this.TryGetRotation(out _r); return _r; } }

        /// <summary>
        /// Perspective is cached the same way; a value of 0 is non-null and counts as a successful
        /// read.
        /// </summary>
        public bool TryGetPerspective(out System.Nullable<int> value)
        {
            if (this._state_Perspective == 0)
            {
                try { this._value_Perspective = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.Perspective(this._element); this._state_Perspective = (this._value_Perspective == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_Perspective = 2; }
                catch (global::System.Exception) { this._state_Perspective = 2; }
            }
            value = this._value_Perspective;
            return this._state_Perspective == 1;
        }
        public System.Nullable<int> Perspective { get { System.Nullable<int> _r; this.TryGetPerspective(out _r); return _r; } }

        /// <summary>
        /// The helper already returns the value as the project's ChartBarShape enum, so this method
        /// only caches it and does no conversion of its own.
        /// </summary>
        public bool TryGetBarShape(out System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ChartBarShape> value)
        {
            if (this._state_BarShape == 0)
            {
                try { this._value_BarShape = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.BarShape(this._element); this._state_BarShape = (this._value_BarShape == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_BarShape = 2; }
                catch (global::System.Exception) { this._state_BarShape = 2; }
            }
            value = this._value_BarShape;
            return this._state_BarShape == 1;
        }
        public System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ChartBarShape> BarShape { get { System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ChartBarShape> _r; this.TryGetBarShape(out _r); return _r; } }

        /// <summary>
        /// PlotBy arrives from the helper as the project's RowCol enum and is cached like BarShape;
        /// the out value is null whenever this returns false.
        /// </summary>
        public bool TryGetPlotBy(out System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.RowCol> value)
        {
            if (this._state_PlotBy == 0)
            {
                try { this._value_PlotBy = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.PlotBy(this._element); this._state_PlotBy = (this._value_PlotBy == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_PlotBy = 2; }
                catch (global::System.Exception) { this._state_PlotBy = 2; }
            }
            value = this._value_PlotBy;
            return this._state_PlotBy == 1;
        }
        public System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.RowCol> PlotBy { get { System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.RowCol> _r; this.TryGetPlotBy(out _r); return _r; } }

        /// <summary>
        /// Blank-cell handling is cached the same way, as the project's DisplayBlanksAs enum.
        /// </summary>
        public bool TryGetDisplayBlanksAs(out System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.DisplayBlanksAs> value)
        {
            if (this._state_DisplayBlanksAs == 0)
            {
                try { this._value_DisplayBlanksAs = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.DisplayBlanksAs(this._element); this._state_DisplayBlanksAs = (this._value_DisplayBlanksAs == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_DisplayBlanksAs = 2; }
                catch (global::System.Exception) { this._state_DisplayBlanksAs = 2; }
            }
            value = this._value_DisplayBlanksAs;
            return this._state_DisplayBlanksAs == 1;
        }
        public System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.DisplayBlanksAs> DisplayBlanksAs { get { System.Nullable<global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.DisplayBlanksAs> _r; this.TryGetDisplayBlanksAs(out _r); return _r; } }

        /// <summary>
        /// As with the other flags, a false from the helper counts as a successful read and yields
        /// a true return.
        /// </summary>
        public bool TryGetShowDataLabelsOverMaximum(out System.Nullable<bool> value)
        {
            if (this._state_ShowDataLabelsOverMaximum == 0)
            {
                try { this._value_ShowDataLabelsOverMaximum = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.ShowDataLabelsOverMaximum(this._element); this._state_ShowDataLabelsOverMaximum = (this._value_ShowDataLabelsOverMaximum == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_ShowDataLabelsOverMaximum = 2; }
                catch (global::System.Exception) { this._state_ShowDataLabelsOverMaximum = 2; }
            }
            value = this._value_ShowDataLabelsOverMaximum;
            return this._state_ShowDataLabelsOverMaximum == 1;
        }
        public System.Nullable<bool> ShowDataLabelsOverMaximum { get { System.Nullable<bool> _r; this.TryGetShowDataLabelsOverMaximum(out _r); return _r; } }

        /// <summary>
        /// A group count of 0 is a non-null value, so it still sets state 1 and a true return.
        /// </summary>
        public bool TryGetChartGroupCount(out System.Nullable<int> value)
        {
            if (this._state_ChartGroupCount == 0)
            {
                try { this._value_ChartGroupCount = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.ChartGroupCount(this._element); this._state_ChartGroupCount = (this._value_ChartGroupCount == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_ChartGroupCount = 2; }
                catch (global::System.Exception) { this._state_ChartGroupCount = 2; }
            }
            value = this._value_ChartGroupCount;
            return this._state_ChartGroupCount == 1;
        }
        public System.Nullable<int> ChartGroupCount { get { System.Nullable<int> _r; this.TryGetChartGroupCount(out _r); return _r; } }

        /// <summary>
        /// Fetches the raw COM ChartTitle once; the Title property relies on this method and wraps
        /// its result.
        /// </summary>
        public bool TryGetTitle(out global::Microsoft.Office.Interop.PowerPoint.ChartTitle value)
        {
            if (this._state_Title == 0)
            {
                try { this._value_Title = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.Title(this._element); this._state_Title = (this._value_Title == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_Title = 2; }
                catch (global::System.Exception) { this._state_Title = 2; }
            }
            value = this._value_Title;
            return this._state_Title == 1;
        }
        /// <summary>
        /// Returns a CachedChartTitle around the COM title, or null when the title could not be
        /// read. The same wrapper instance is returned on every call, so all callers share its
        /// per-property caches.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedChartTitle Title
        {
            get
            {
                if (!this._cacheBuilt_Title)
                {
                    // Set before the read so that a failed TryGetTitle leaves _cache_Title null
                    // permanently instead of being retried on each access.
                    this._cacheBuilt_Title = true;
                    global::Microsoft.Office.Interop.PowerPoint.ChartTitle __tmp;
                    if (this.TryGetTitle(out __tmp)) { if (__tmp != null) { this._cache_Title = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedChartTitle(__tmp); } }
                }
                return this._cache_Title;
            }
        }

        /// <summary>
        /// The legend uses the same two steps as the title: this method caches the raw COM Legend,
        /// and the Legend property wraps it in a CachedChartLegend once.
        /// </summary>
        public bool TryGetLegend(out global::Microsoft.Office.Interop.PowerPoint.Legend value)
        {
            if (this._state_Legend == 0)
            {
                try { this._value_Legend = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.Legend(this._element); this._state_Legend = (this._value_Legend == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_Legend = 2; }
                catch (global::System.Exception) { this._state_Legend = 2; }
            }
            value = this._value_Legend;
            return this._state_Legend == 1;
        }
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedChartLegend Legend
        {
            get
            {
                if (!this._cacheBuilt_Legend)
                {
                    // If the legend read fails, this property keeps returning null. It does not
                    // consult HasLegend.
                    this._cacheBuilt_Legend = true;
                    global::Microsoft.Office.Interop.PowerPoint.Legend __tmp;
                    if (this.TryGetLegend(out __tmp)) { if (__tmp != null) { this._cache_Legend = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedChartLegend(__tmp); } }
                }
                return this._cache_Legend;
            }
        }

        /// <summary>
        /// Caches the raw COM PlotArea from ChartDefinition.PlotArea under the same state rules.
        /// </summary>
        public bool TryGetPlotArea(out global::Microsoft.Office.Interop.PowerPoint.PlotArea value)
        {
            if (this._state_PlotArea == 0)
            {
                try { this._value_PlotArea = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.PlotArea(this._element); this._state_PlotArea = (this._value_PlotArea == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_PlotArea = 2; }
                catch (global::System.Exception) { this._state_PlotArea = 2; }
            }
            value = this._value_PlotArea;
            return this._state_PlotArea == 1;
        }
        /// <summary>
        /// Wraps the plot area in a CachedChartPlotArea at most once and returns null for the rest
        /// of the instance's life if the read failed.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedChartPlotArea PlotArea
        {
            get
            {
                if (!this._cacheBuilt_PlotArea)
                {
                    this._cacheBuilt_PlotArea = true;
                    global::Microsoft.Office.Interop.PowerPoint.PlotArea __tmp;
                    if (this.TryGetPlotArea(out __tmp)) { if (__tmp != null) { this._cache_PlotArea = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedChartPlotArea(__tmp); } }
                }
                return this._cache_PlotArea;
            }
        }

        /// <summary>
        /// Caches the raw COM ChartArea from ChartDefinition.ChartArea under the same state rules.
        /// </summary>
        public bool TryGetChartArea(out global::Microsoft.Office.Interop.PowerPoint.ChartArea value)
        {
            if (this._state_ChartArea == 0)
            {
                try { this._value_ChartArea = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.ChartArea(this._element); this._state_ChartArea = (this._value_ChartArea == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_ChartArea = 2; }
                catch (global::System.Exception) { this._state_ChartArea = 2; }
            }
            value = this._value_ChartArea;
            return this._state_ChartArea == 1;
        }
        /// <summary>
        /// Returns one shared CachedChartArea, so its position and size reads are also made at most
        /// once per chart wrapper.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedChartArea ChartArea
        {
            get
            {
                if (!this._cacheBuilt_ChartArea)
                {
                    this._cacheBuilt_ChartArea = true;
                    global::Microsoft.Office.Interop.PowerPoint.ChartArea __tmp;
                    if (this.TryGetChartArea(out __tmp)) { if (__tmp != null) { this._cache_ChartArea = new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedChartArea(__tmp); } }
                }
                return this._cache_ChartArea;
            }
        }

        /// <summary>
        /// Builds the axis list on first access by enumerating ChartDefinition.Axes and wrapping
        /// each non-null item in a CachedChartAxis. Null items are dropped, so the list can be
        /// shorter than the helper's sequence, and later calls return the same list.
        /// </summary>
        public global::System.Collections.Generic.IReadOnlyList<global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedChartAxis> Axes
        {
            get
            {
                if (!this._materialized_Axes)
                {
                    // Set before the try so that an exception is not retried on later reads.
                    this._materialized_Axes = true;
                    // The list is assigned only after enumeration finishes, so if any item or the
                    // enumeration throws partway, the partial list is discarded and Axes returns
                    // null. A null from the helper also gives null, while an empty sequence gives
                    // an empty list.
                    try { var __items = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartDefinition.Axes(this._element); if (__items != null) { var __lst = new global::System.Collections.Generic.List<global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedChartAxis>(); foreach (var __i in __items) { if (__i != null) { __lst.Add(new global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.CachedChartAxis(__i)); } } this._cache_Axes = __lst; } }
                    catch (global::System.Runtime.InteropServices.COMException) { }
                    catch (global::System.Exception) { }
                }
                // Null here means the axes could not be read, so callers must check it before
                // counting or indexing.
                return this._cache_Axes;
            }
        }
    }
}
#pragma warning restore CS0162
