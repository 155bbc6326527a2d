/*
 * Wraps a PowerPoint ChartArea COM object and reads its top, left, width and height once each
 * through the ChartAreaDefinition helpers, caching both the value and whether the read worked. It
 * uses the same state scheme as CachedChart: 0 means not yet read, 1 means a non-null value, and 2
 * means a null or failed read that is never retried.
 */
#pragma warning disable CS0162
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using System.Runtime.InteropServices;
    using global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
    using global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using Microsoft.Office.Interop.PowerPoint;

    public sealed class CachedChartArea : global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedChartArea
    {
        /// <summary>
        /// The wrapped COM chart area, passed to every ChartAreaDefinition helper and returned
        /// unchanged by Element.
        /// </summary>
        private readonly global::Microsoft.Office.Interop.PowerPoint.ChartArea _element;
        private byte _state_Top;
        private System.Nullable<double> _value_Top;
        private byte _state_Left;
        private System.Nullable<double> _value_Left;
        private byte _state_Width;
        private System.Nullable<double> _value_Width;
        private byte _state_Height;
        private System.Nullable<double> _value_Height;

        public CachedChartArea(global::Microsoft.Office.Interop.PowerPoint.ChartArea element)
        {
            this._element = element;
        }

        public global::Microsoft.Office.Interop.PowerPoint.ChartArea Element => this._element;

        /// <summary>
        /// Reads Top on the first call only. For example, if the helper returns 12.5, every later
        /// call returns true and 12.5 without touching COM, while an exception gives false and null
        /// from then on.
        /// </summary>
        public bool TryGetTop(out System.Nullable<double> value)
        {
            if (this._state_Top == 0)
            {
                // A position of 0 is a non-null value and still counts as a successful read; only
                // a null result or an exception sets state 2.
                try { this._value_Top = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartAreaDefinition.Top(this._element); this._state_Top = (this._value_Top == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_Top = 2; }
                catch (global::System.Exception) { this._state_Top = 2; }
            }
            value = this._value_Top;
            return this._state_Top == 1;
        }
        /// <summary>
        /// Drops the success flag, so null means either a failed read or a null from the helper.
        /// </summary>
        public System.Nullable<double> Top { get { System.Nullable<double> _r; this.TryGetTop(out _r); return _r; } }

        public bool TryGetLeft(out System.Nullable<double> value)
        {
            if (this._state_Left == 0)
            {
                try { this._value_Left = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartAreaDefinition.Left(this._element); this._state_Left = (this._value_Left == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_Left = 2; }
                catch (global::System.Exception) { this._state_Left = 2; }
            }
            value = this._value_Left;
            return this._state_Left == 1;
        }
        public System.Nullable<double> Left { get { System.Nullable<double> _r; this.TryGetLeft(out _r); return _r; } }

        /// <summary>
        /// Once cached, the width and height do not follow later changes to the COM chart area.
        /// </summary>
        public bool TryGetWidth(out System.Nullable<double> value)
        {
            if (this._state_Width == 0)
            {
                try { this._value_Width = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartAreaDefinition.Width(this._element); this._state_Width = (this._value_Width == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_Width = 2; }
                catch (global::System.Exception) { this._state_Width = 2; }
            }
            value = this._value_Width;
            return this._state_Width == 1;
        }
        public System.Nullable<double> Width { get { System.Nullable<double> _r; this.TryGetWidth(out _r); return _r; } }

        public bool TryGetHeight(out System.Nullable<double> value)
        {
            if (this._state_Height == 0)
            {
                try { this._value_Height = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ChartAreaDefinition.Height(this._element); this._state_Height = (this._value_Height == null ? (byte)2 : (byte)1); }
                catch (global::System.Runtime.InteropServices.COMException) { this._state_Height = 2; }
                catch (global::System.Exception) { this._state_Height = 2; }
            }
            value = this._value_Height;
            return this._state_Height == 1;
        }
        public System.Nullable<double> Height { get { System.Nullable<double> _r; this.TryGetHeight(out _r); return _r; } }
    }
}
#pragma warning restore CS0162
