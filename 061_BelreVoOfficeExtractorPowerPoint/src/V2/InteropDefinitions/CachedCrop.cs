/*
 * Wraps an Office Crop object and memoizes eight float measurements: the picture's offsets, width
 * and height, and the shape's left, top, width and height. Each slot pairs a byte state with a
 * float? value, read through CropDefinition the first time it is requested. State 0 means unread,
 * 1 means a number was obtained, and 2 means the read gave no value or threw. That outcome is then
 * kept. Properties call their TryGet methods and return the number or null, so the values are
 * fetched lazily and independently of one another.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Utilities;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// Once read, a measurement is not refreshed, even if the underlying crop changes; a new
    /// instance is needed to see new values.
    /// </summary>
    public sealed class CachedCrop : ICachedCrop
    {
        /// <summary>
        /// Set once by the constructor and passed to every CropDefinition call.
        /// </summary>
        private readonly Crop _element;
        /// <summary>
        /// Uses the same encoding as every _state_ field here: 0 unread, 1 has a number, 2 empty or
        /// failed.
        /// </summary>
        private byte _state_PictureOffsetX;
        /// <summary>
        /// Stays empty until a read yields a number, including after a read that throws.
        /// </summary>
        private System.Nullable<float> _value_PictureOffsetX;
        private byte _state_PictureOffsetY;
        private System.Nullable<float> _value_PictureOffsetY;
        private byte _state_PictureWidth;
        private System.Nullable<float> _value_PictureWidth;
        private byte _state_PictureHeight;
        private System.Nullable<float> _value_PictureHeight;
        private byte _state_ShapeLeft;
        private System.Nullable<float> _value_ShapeLeft;
        private byte _state_ShapeTop;
        private System.Nullable<float> _value_ShapeTop;
        private byte _state_ShapeWidth;
        private System.Nullable<float> _value_ShapeWidth;
        private byte _state_ShapeHeight;
        private System.Nullable<float> _value_ShapeHeight;

        /// <summary>
        /// No measurement is read here; all states start at 0.
        /// </summary>
        public CachedCrop(Crop element)
        {
            _element = element;
        }

        public Crop Element => _element;

        public bool TryGetPictureOffsetX(out System.Nullable<float> value)
        {
            // Only state 0 starts a read; states 1 and 2 return the cached outcome directly.
            if (_state_PictureOffsetX == 0)
            {
                try
                {
                    _value_PictureOffsetX = CropDefinition.PictureOffsetX(_element);
                    // A value of 0 still has HasValue true, so it counts as success; only an empty
                    // Nullable leads to state 2.
                    _state_PictureOffsetX = !(_value_PictureOffsetX.HasValue) ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    // A COM error is cached as a failure like any other exception, so the slot
                    // returns false from then on.
                    _state_PictureOffsetX = 2;
                }
                catch (Exception)
                {
                    _state_PictureOffsetX = 2;
                }
            }
            // On failure, value is an empty float?, because the field was never given a number.
            value = _value_PictureOffsetX;
            return _state_PictureOffsetX == 1;
        }

        /// <summary>
        /// Returns the number, or null when PictureOffsetX is unavailable.
        /// </summary>
        public System.Nullable<float> PictureOffsetX => TryGetPictureOffsetX(out var value) ? value : default;
        public bool TryGetPictureOffsetY(out System.Nullable<float> value)
        {
            if (_state_PictureOffsetY == 0)
            {
                try
                {
                    _value_PictureOffsetY = CropDefinition.PictureOffsetY(_element);
                    _state_PictureOffsetY = !(_value_PictureOffsetY.HasValue) ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_PictureOffsetY = 2;
                }
                catch (Exception)
                {
                    _state_PictureOffsetY = 2;
                }
            }
            value = _value_PictureOffsetY;
            return _state_PictureOffsetY == 1;
        }

        public System.Nullable<float> PictureOffsetY => TryGetPictureOffsetY(out var value) ? value : default;
        public bool TryGetPictureWidth(out System.Nullable<float> value)
        {
            if (_state_PictureWidth == 0)
            {
                try
                {
                    // Width and height are read separately from the offsets, so one slot can fail
                    // while the others succeed.
                    _value_PictureWidth = CropDefinition.PictureWidth(_element);
                    _state_PictureWidth = !(_value_PictureWidth.HasValue) ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_PictureWidth = 2;
                }
                catch (Exception)
                {
                    _state_PictureWidth = 2;
                }
            }
            value = _value_PictureWidth;
            return _state_PictureWidth == 1;
        }

        public System.Nullable<float> PictureWidth => TryGetPictureWidth(out var value) ? value : default;
        public bool TryGetPictureHeight(out System.Nullable<float> value)
        {
            if (_state_PictureHeight == 0)
            {
                try
                {
                    _value_PictureHeight = CropDefinition.PictureHeight(_element);
                    _state_PictureHeight = !(_value_PictureHeight.HasValue) ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_PictureHeight = 2;
                }
                catch (Exception)
                {
                    _state_PictureHeight = 2;
                }
            }
            value = _value_PictureHeight;
            return _state_PictureHeight == 1;
        }

        public System.Nullable<float> PictureHeight => TryGetPictureHeight(out var value) ? value : default;
        public bool TryGetShapeLeft(out System.Nullable<float> value)
        {
            if (_state_ShapeLeft == 0)
            {
                try
                {
                    // Example: if CropDefinition returns 12.5, the state becomes 1 and
                    // TryGetShapeLeft yields true and 12.5. If it returns an empty float?, the
                    // state becomes 2 and every call yields false and null.
                    _value_ShapeLeft = CropDefinition.ShapeLeft(_element);
                    _state_ShapeLeft = !(_value_ShapeLeft.HasValue) ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_ShapeLeft = 2;
                }
                catch (Exception)
                {
                    _state_ShapeLeft = 2;
                }
            }
            value = _value_ShapeLeft;
            return _state_ShapeLeft == 1;
        }

        public System.Nullable<float> ShapeLeft => TryGetShapeLeft(out var value) ? value : default;
        public bool TryGetShapeTop(out System.Nullable<float> value)
        {
            if (_state_ShapeTop == 0)
            {
                try
                {
                    _value_ShapeTop = CropDefinition.ShapeTop(_element);
                    _state_ShapeTop = !(_value_ShapeTop.HasValue) ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_ShapeTop = 2;
                }
                catch (Exception)
                {
                    _state_ShapeTop = 2;
                }
            }
            value = _value_ShapeTop;
            return _state_ShapeTop == 1;
        }

        public System.Nullable<float> ShapeTop => TryGetShapeTop(out var value) ? value : default;
        public bool TryGetShapeWidth(out System.Nullable<float> value)
        {
            if (_state_ShapeWidth == 0)
            {
                try
                {
                    // Follows the same single-read rule as the slots above.
                    _value_ShapeWidth = CropDefinition.ShapeWidth(_element);
                    _state_ShapeWidth = !(_value_ShapeWidth.HasValue) ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_ShapeWidth = 2;
                }
                catch (Exception)
                {
                    _state_ShapeWidth = 2;
                }
            }
            value = _value_ShapeWidth;
            return _state_ShapeWidth == 1;
        }

        public System.Nullable<float> ShapeWidth => TryGetShapeWidth(out var value) ? value : default;
        public bool TryGetShapeHeight(out System.Nullable<float> value)
        {
            if (_state_ShapeHeight == 0)
            {
                try
                {
                    _value_ShapeHeight = CropDefinition.ShapeHeight(_element);
                    // The last slot, read at most once per instance like the rest.
                    _state_ShapeHeight = !(_value_ShapeHeight.HasValue) ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_ShapeHeight = 2;
                }
                catch (Exception)
                {
                    _state_ShapeHeight = 2;
                }
            }
            value = _value_ShapeHeight;
            return _state_ShapeHeight == 1;
        }

        /// <summary>
        /// Null when ShapeHeight could not be read; otherwise the number cached on the first call.
        /// </summary>
        public System.Nullable<float> ShapeHeight => TryGetShapeHeight(out var value) ? value : default;
    }
}
