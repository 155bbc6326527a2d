/*
 * Wraps one chart plot area from the PowerPoint interop library and caches eight geometry
 * readings: the outer Top, Left, Width and Height, and the Inside forms of the same four. Each
 * reading has its own byte state and nullable double, filled on the first TryGet call through
 * ChartPlotAreaDefinition and reused afterwards. Repeated layout queries therefore touch the COM
 * object at most once per reading. The readings are independent: a failed Width does not stop
 * Height from being read, and none is derived from another.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Entities;
using Microsoft.Office.Interop.PowerPoint;
using System;
using System.Runtime.InteropServices;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedChartPlotArea : ICachedChartPlotArea
    {
        /// <summary>
        /// The interop plot area that every reader queries; it is fixed for the life of the
        /// wrapper.
        /// </summary>
        private readonly PlotArea _element;
        /// <summary>
        /// Each _state_ field uses 0 for unread, 1 for a stored value, and 2 for a null result or a
        /// caught exception; it moves away from 0 only once.
        /// </summary>
        private byte _state_Top;
        private double? _value_Top;
        private byte _state_Left;
        private double? _value_Left;
        private byte _state_Width;
        private double? _value_Width;
        private byte _state_Height;
        private double? _value_Height;
        /// <summary>
        /// The inside readings are kept apart from the outer ones and are not computed from them
        /// here; both sets come straight from ChartPlotAreaDefinition.
        /// </summary>
        private byte _state_InsideTop;
        private double? _value_InsideTop;
        private byte _state_InsideLeft;
        private double? _value_InsideLeft;
        private byte _state_InsideWidth;
        private double? _value_InsideWidth;
        private byte _state_InsideHeight;
        private double? _value_InsideHeight;

        public CachedChartPlotArea(PlotArea element)
        {
            _element = element;
        }

        public PlotArea Element
        {
            get { return _element; }
        }

        /// <summary>
        /// Returns true only for state 1. Example: a first read giving 12.5 stores it, sets state
        /// 1, and returns true with 12.5; a second call returns the same without a read. A read
        /// that throws leaves the value null and sets state 2, so every later call returns false
        /// with null.
        /// </summary>
        public bool TryGetTop(out double? value)
        {
            if (_state_Top == 0)
            {
                try
                {
                    _value_Top = ChartPlotAreaDefinition.Top(_element);
                    _state_Top = _value_Top.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    // Both catch blocks record the same outcome, so the kind of failure is not
                    // kept, and the exception never reaches the caller.
                    _state_Top = 2;
                }
                catch (Exception)
                {
                    _state_Top = 2;
                }
            }
            
            // Assigned on both the first and the cached path, so the out value matches the stored
            // field whatever the state.
            value = _value_Top;
            return _state_Top == 1;
        }

        /// <summary>
        /// TryGetTop returns true exactly when the value is non-null, so this property loses no
        /// information by discarding the flag.
        /// </summary>
        public double? Top
        {
            get
            {
                double? value;
                TryGetTop(out value);
                return value;
            }
        }

        public bool TryGetLeft(out double? value)
        {
            if (_state_Left == 0)
            {
                try
                {
                    _value_Left = ChartPlotAreaDefinition.Left(_element);
                    _state_Left = _value_Left.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_Left = 2;
                }
                catch (Exception)
                {
                    _state_Left = 2;
                }
            }
            
            value = _value_Left;
            return _state_Left == 1;
        }

        public double? Left
        {
            get
            {
                double? value;
                TryGetLeft(out value);
                return value;
            }
        }

        /// <summary>
        /// Stored exactly as the reader returns it; a width of 0.0 is a value and gives true.
        /// </summary>
        public bool TryGetWidth(out double? value)
        {
            if (_state_Width == 0)
            {
                try
                {
                    _value_Width = ChartPlotAreaDefinition.Width(_element);
                    _state_Width = _value_Width.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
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

        public double? Width
        {
            get
            {
                double? value;
                TryGetWidth(out value);
                return value;
            }
        }

        /// <summary>
        /// Same read-once pattern for Height, with a state separate from Width.
        /// </summary>
        public bool TryGetHeight(out double? value)
        {
            if (_state_Height == 0)
            {
                try
                {
                    _value_Height = ChartPlotAreaDefinition.Height(_element);
                    _state_Height = _value_Height.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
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

        public double? Height
        {
            get
            {
                double? value;
                TryGetHeight(out value);
                return value;
            }
        }

        /// <summary>
        /// The first inside reading; it is cached separately like the others, so inside and outer
        /// values may come from reads made at different times.
        /// </summary>
        public bool TryGetInsideTop(out double? value)
        {
            if (_state_InsideTop == 0)
            {
                try
                {
                    _value_InsideTop = ChartPlotAreaDefinition.InsideTop(_element);
                    _state_InsideTop = _value_InsideTop.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_InsideTop = 2;
                }
                catch (Exception)
                {
                    _state_InsideTop = 2;
                }
            }
            
            value = _value_InsideTop;
            return _state_InsideTop == 1;
        }

        public double? InsideTop
        {
            get
            {
                double? value;
                TryGetInsideTop(out value);
                return value;
            }
        }

        /// <summary>
        /// Same one-shot read for InsideLeft through ChartPlotAreaDefinition.InsideLeft.
        /// </summary>
        public bool TryGetInsideLeft(out double? value)
        {
            if (_state_InsideLeft == 0)
            {
                try
                {
                    _value_InsideLeft = ChartPlotAreaDefinition.InsideLeft(_element);
                    _state_InsideLeft = _value_InsideLeft.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_InsideLeft = 2;
                }
                catch (Exception)
                {
                    _state_InsideLeft = 2;
                }
            }
            
            value = _value_InsideLeft;
            return _state_InsideLeft == 1;
        }

        public double? InsideLeft
        {
            get
            {
                double? value;
                TryGetInsideLeft(out value);
                return value;
            }
        }

        /// <summary>
        /// Same one-shot read for InsideWidth, independent of the outer Width.
        /// </summary>
        public bool TryGetInsideWidth(out double? value)
        {
            if (_state_InsideWidth == 0)
            {
                try
                {
                    _value_InsideWidth = ChartPlotAreaDefinition.InsideWidth(_element);
                    _state_InsideWidth = _value_InsideWidth.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_InsideWidth = 2;
                }
                catch (Exception)
                {
                    _state_InsideWidth = 2;
                }
            }
            
            value = _value_InsideWidth;
            return _state_InsideWidth == 1;
        }

        public double? InsideWidth
        {
            get
            {
                double? value;
                TryGetInsideWidth(out value);
                return value;
            }
        }

        /// <summary>
        /// The last of the eight readings, following the same state rules.
        /// </summary>
        public bool TryGetInsideHeight(out double? value)
        {
            if (_state_InsideHeight == 0)
            {
                try
                {
                    _value_InsideHeight = ChartPlotAreaDefinition.InsideHeight(_element);
                    _state_InsideHeight = _value_InsideHeight.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_InsideHeight = 2;
                }
                catch (Exception)
                {
                    _state_InsideHeight = 2;
                }
            }
            
            value = _value_InsideHeight;
            return _state_InsideHeight == 1;
        }

        /// <summary>
        /// Returns the cached inside height or null; the first access may reach the COM object.
        /// </summary>
        public double? InsideHeight
        {
            get
            {
                double? value;
                TryGetInsideHeight(out value);
                return value;
            }
        }
    }
}
