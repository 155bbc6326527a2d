/*
 * Wraps a PowerPoint TextEffectFormat and exposes eight of its font and layout settings, each read
 * lazily on first access and cached. Every setting has its own state byte and value field, so each
 * one is read independently and a failure in one leaves the others untouched. Any exception from
 * the definition helper is swallowed and recorded as failure, after which the Try method returns
 * false and the property returns null. No call is retried once its state has left 0.
 */
using System;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedTextEffectFormat : ICachedTextEffectFormat
    {
        private readonly TextEffectFormat _element;
        /// <summary>
        /// 0 means not yet read, 1 means read with a value, and 2 means the helper returned null or
        /// threw. Every other state field in this class uses the same scheme.
        /// </summary>
        private byte _state_FontBold;
        /// <summary>
        /// Stays null until a successful read, and stays null for good if the read fails.
        /// </summary>
        private bool? _value_FontBold;
        private byte _state_FontItalic;
        private bool? _value_FontItalic;
        private byte _state_Tracking;
        private float? _value_Tracking;
        private byte _state_RotatedChars;
        private bool? _value_RotatedChars;
        private byte _state_NormalizedHeight;
        private bool? _value_NormalizedHeight;
        private byte _state_KernedPairs;
        private bool? _value_KernedPairs;
        private byte _state_FontSize;
        private float? _value_FontSize;
        private byte _state_FontName;
        private string _value_FontName;
        /// <summary>
        /// No interop call happens here; every read waits until its property or Try method is first
        /// used.
        /// </summary>
        public CachedTextEffectFormat(TextEffectFormat element)
        {
            _element = element;
        }
        public TextEffectFormat Element
        {
            get { return _element; }
        }
        public bool TryGetFontBold(out bool? value)
        {
            // Only the first call reaches the helper; later calls skip straight to returning the
            // cached pair.
            if (_state_FontBold == 0)
            {
                try
                {
                    // A throw skips this assignment, so the value remains null while the state
                    // becomes 2.
                    _value_FontBold = TextEffectFormatDefinition.FontBold(_element);
                    // Nullable results count as success only when HasValue is true, so an empty
                    // result is treated like a failure.
                    _state_FontBold = _value_FontBold.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_FontBold = 2;
                }
                catch (Exception)
                {
                    _state_FontBold = 2;
                }
            }
            // The out parameter is always assigned, so callers get null after a failure rather
            // than an unset value.
            value = _value_FontBold;
            return _state_FontBold == 1;
        }
        public bool? FontBold
        {
            get
            {
                bool? __v;
                // The success flag is discarded; null here means either the value is absent or the
                // read failed.
                TryGetFontBold(out __v);
                return __v;
            }
        }
        public bool TryGetFontItalic(out bool? value)
        {
            if (_state_FontItalic == 0)
            {
                try
                {
                    _value_FontItalic = TextEffectFormatDefinition.FontItalic(_element);
                    _state_FontItalic = _value_FontItalic.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_FontItalic = 2;
                }
                catch (Exception)
                {
                    _state_FontItalic = 2;
                }
            }
            value = _value_FontItalic;
            return _state_FontItalic == 1;
        }
        public bool? FontItalic
        {
            get
            {
                bool? __v;
                TryGetFontItalic(out __v);
                return __v;
            }
        }
        /// <summary>
        /// Tracking is read into a nullable float; a null result marks failure exactly as a thrown
        /// exception does.
        /// </summary>
        public bool TryGetTracking(out float? value)
        {
            if (_state_Tracking == 0)
            {
                try
                {
                    _value_Tracking = TextEffectFormatDefinition.Tracking(_element);
                    _state_Tracking = _value_Tracking.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Tracking = 2;
                }
                catch (Exception)
                {
                    _state_Tracking = 2;
                }
            }
            value = _value_Tracking;
            return _state_Tracking == 1;
        }
        public float? Tracking
        {
            get
            {
                float? __v;
                TryGetTracking(out __v);
                return __v;
            }
        }
        /// <summary>
        /// After the state becomes 2, later calls return false with null without calling interop
        /// again.
        /// </summary>
        public bool TryGetRotatedChars(out bool? value)
        {
            if (_state_RotatedChars == 0)
            {
                try
                {
                    _value_RotatedChars = TextEffectFormatDefinition.RotatedChars(_element);
                    _state_RotatedChars = _value_RotatedChars.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_RotatedChars = 2;
                }
                catch (Exception)
                {
                    _state_RotatedChars = 2;
                }
            }
            value = _value_RotatedChars;
            return _state_RotatedChars == 1;
        }
        public bool? RotatedChars
        {
            get
            {
                bool? __v;
                TryGetRotatedChars(out __v);
                return __v;
            }
        }
        /// <summary>
        /// Follows the same read-once pattern; its result does not depend on any other setting
        /// having been read first.
        /// </summary>
        public bool TryGetNormalizedHeight(out bool? value)
        {
            if (_state_NormalizedHeight == 0)
            {
                try
                {
                    _value_NormalizedHeight = TextEffectFormatDefinition.NormalizedHeight(_element);
                    _state_NormalizedHeight = _value_NormalizedHeight.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_NormalizedHeight = 2;
                }
                catch (Exception)
                {
                    _state_NormalizedHeight = 2;
                }
            }
            value = _value_NormalizedHeight;
            return _state_NormalizedHeight == 1;
        }
        public bool? NormalizedHeight
        {
            get
            {
                bool? __v;
                TryGetNormalizedHeight(out __v);
                return __v;
            }
        }
        public bool TryGetKernedPairs(out bool? value)
        {
            if (_state_KernedPairs == 0)
            {
                try
                {
                    // A failure here leaves only the kerned-pairs state at 2, and the other cached
                    // settings are unaffected.
                    _value_KernedPairs = TextEffectFormatDefinition.KernedPairs(_element);
                    _state_KernedPairs = _value_KernedPairs.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_KernedPairs = 2;
                }
                catch (Exception)
                {
                    _state_KernedPairs = 2;
                }
            }
            value = _value_KernedPairs;
            return _state_KernedPairs == 1;
        }
        public bool? KernedPairs
        {
            get
            {
                bool? __v;
                TryGetKernedPairs(out __v);
                return __v;
            }
        }
        public bool TryGetFontSize(out float? value)
        {
            if (_state_FontSize == 0)
            {
                try
                {
                    // The font size is cached as a nullable float under the same three-state rule.
                    _value_FontSize = TextEffectFormatDefinition.FontSize(_element);
                    _state_FontSize = _value_FontSize.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_FontSize = 2;
                }
                catch (Exception)
                {
                    _state_FontSize = 2;
                }
            }
            value = _value_FontSize;
            return _state_FontSize == 1;
        }
        public float? FontSize
        {
            get
            {
                float? __v;
                TryGetFontSize(out __v);
                return __v;
            }
        }
        public bool TryGetFontName(out string value)
        {
            if (_state_FontName == 0)
            {
                try
                {
                    // The font name is a reference type, so it is checked against null below
                    // instead of with HasValue.
                    _value_FontName = TextEffectFormatDefinition.FontName(_element);
                    // Only null counts as missing, so an empty font name is recorded as a
                    // successful read.
                    _state_FontName = _value_FontName == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_FontName = 2;
                }
                catch (Exception)
                {
                    _state_FontName = 2;
                }
            }
            value = _value_FontName;
            return _state_FontName == 1;
        }
        public string FontName
        {
            get
            {
                string __v;
                // Returns the cached name, which is null whenever the read produced nothing or
                // threw.
                TryGetFontName(out __v);
                return __v;
            }
        }

    }
}
