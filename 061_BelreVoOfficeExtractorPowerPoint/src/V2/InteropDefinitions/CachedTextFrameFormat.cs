/*
 * Wraps a PowerPoint TextFrame2 and reads each of its twelve layout values (auto-size, the four
 * margins, orientation, vertical anchor, word wrap and the four bounds) at most once, through the
 * static TextFrameFormatDefinition helpers. Each value has a byte state field and a nullable value
 * field: 0 means not read yet, 1 means a non-null value was read, and 2 means the read returned
 * null or threw. A TryGet method does the read on its first call and returns true only for state
 * 1. The matching property calls it and drops the flag, so callers see null for both a failure and
 * an absent value. Every value is a snapshot of that first read, so later changes to the frame are
 * not seen through this instance.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using Microsoft.Office.Interop.PowerPoint;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Interfaces;

    public sealed class CachedTextFrameFormat : ICachedTextFrameFormat
    {
        /// <summary>
        /// The wrapped frame is passed to every TextFrameFormatDefinition call and is exposed
        /// unchanged through Element.
        /// </summary>
        private readonly TextFrame2 _element;

        /// <summary>
        /// These state codes are shared by every pair below. 0 means unread, which is the default
        /// for a new instance, 1 means read with a value, and 2 means the read gave null or threw.
        /// Once a state is non-zero it never goes back to 0, so no value is fetched from the frame
        /// twice.
        /// </summary>
        private byte _state_AutoSize;
        /// <summary>
        /// This stays null when the read threw, because the assignment never ran. TryGetAutoSize
        /// then hands out this null together with false.
        /// </summary>
        private AutoSize? _value_AutoSize;

        private byte _state_MarginBottom;
        private float? _value_MarginBottom;

        private byte _state_MarginLeft;
        private float? _value_MarginLeft;

        private byte _state_MarginRight;
        private float? _value_MarginRight;

        private byte _state_MarginTop;
        private float? _value_MarginTop;

        private byte _state_Orientation;
        private TextOrientation? _value_Orientation;

        private byte _state_VerticalAnchor;
        private VerticalAnchor? _value_VerticalAnchor;

        private byte _state_WordWrap;
        private bool? _value_WordWrap;

        /// <summary>
        /// The four bound pairs are independent reads, so one bound can be cached while another has
        /// failed.
        /// </summary>
        private byte _state_BoundLeft;
        private float? _value_BoundLeft;

        private byte _state_BoundTop;
        private float? _value_BoundTop;

        private byte _state_BoundHeight;
        private float? _value_BoundHeight;

        private byte _state_BoundWidth;
        private float? _value_BoundWidth;

        /// <summary>
        /// The constructor only stores the frame. Nothing is read until a TryGet method or a
        /// property is first used.
        /// </summary>
        public CachedTextFrameFormat(TextFrame2 element)
        {
            _element = element;
        }

        public TextFrame2 Element => _element;

        /// <summary>
        /// If the helper returns a value, the first call sets state 1 and returns true. A second
        /// call skips the try block and returns the same cached value. If the helper returned null
        /// or threw, this call and every later call return false with value null.
        /// </summary>
        public bool TryGetAutoSize(out AutoSize? value)
        {
            if (_state_AutoSize == 0)
            {
                try
                {
                    _value_AutoSize = TextFrameFormatDefinition.AutoSize(_element);
                    // A null result is folded into the failure state, so true means that a usable
                    // value exists, not merely that the read did not throw.
                    _state_AutoSize = _value_AutoSize == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    // COM failures from the interop call and any other exception both end in state
                    // 2 and are swallowed, so a broken frame never stops the caller. Because the
                    // failure is remembered in the state, the read is not retried.
                    _state_AutoSize = 2;
                }
                catch (Exception)
                {
                    _state_AutoSize = 2;
                }
            }
            // The out value is written on every path, including state 2, so callers that ignore
            // the result still get a defined null.
            value = _value_AutoSize;
            return _state_AutoSize == 1;
        }

        /// <summary>
        /// This property drops the success flag from TryGetAutoSize, so a null here cannot be told
        /// apart from a failed read.
        /// </summary>
        public AutoSize? AutoSize
        {
            get
            {
                TryGetAutoSize(out var v);
                return v;
            }
        }

        /// <summary>
        /// The margin methods repeat the AutoSize pattern with float values. A margin of 0 is a
        /// real value and gives state 1; only null gives state 2.
        /// </summary>
        public bool TryGetMarginBottom(out float? value)
        {
            if (_state_MarginBottom == 0)
            {
                try
                {
                    _value_MarginBottom = TextFrameFormatDefinition.MarginBottom(_element);
                    _state_MarginBottom = _value_MarginBottom == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_MarginBottom = 2;
                }
                catch (Exception)
                {
                    _state_MarginBottom = 2;
                }
            }
            value = _value_MarginBottom;
            return _state_MarginBottom == 1;
        }

        public float? MarginBottom
        {
            get
            {
                TryGetMarginBottom(out var v);
                return v;
            }
        }

        public bool TryGetMarginLeft(out float? value)
        {
            if (_state_MarginLeft == 0)
            {
                try
                {
                    _value_MarginLeft = TextFrameFormatDefinition.MarginLeft(_element);
                    _state_MarginLeft = _value_MarginLeft == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_MarginLeft = 2;
                }
                catch (Exception)
                {
                    _state_MarginLeft = 2;
                }
            }
            value = _value_MarginLeft;
            return _state_MarginLeft == 1;
        }

        public float? MarginLeft
        {
            get
            {
                TryGetMarginLeft(out var v);
                return v;
            }
        }

        public bool TryGetMarginRight(out float? value)
        {
            if (_state_MarginRight == 0)
            {
                try
                {
                    _value_MarginRight = TextFrameFormatDefinition.MarginRight(_element);
                    _state_MarginRight = _value_MarginRight == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_MarginRight = 2;
                }
                catch (Exception)
                {
                    _state_MarginRight = 2;
                }
            }
            value = _value_MarginRight;
            return _state_MarginRight == 1;
        }

        public float? MarginRight
        {
            get
            {
                TryGetMarginRight(out var v);
                return v;
            }
        }

        public bool TryGetMarginTop(out float? value)
        {
            if (_state_MarginTop == 0)
            {
                try
                {
                    _value_MarginTop = TextFrameFormatDefinition.MarginTop(_element);
                    _state_MarginTop = _value_MarginTop == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_MarginTop = 2;
                }
                catch (Exception)
                {
                    _state_MarginTop = 2;
                }
            }
            value = _value_MarginTop;
            return _state_MarginTop == 1;
        }

        public float? MarginTop
        {
            get
            {
                TryGetMarginTop(out var v);
                return v;
            }
        }

        /// <summary>
        /// Each value has its own state byte, so a failure reading the orientation leaves the
        /// margins and bounds unaffected.
        /// </summary>
        public bool TryGetOrientation(out TextOrientation? value)
        {
            if (_state_Orientation == 0)
            {
                try
                {
                    _value_Orientation = TextFrameFormatDefinition.Orientation(_element);
                    _state_Orientation = _value_Orientation == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Orientation = 2;
                }
                catch (Exception)
                {
                    _state_Orientation = 2;
                }
            }
            value = _value_Orientation;
            return _state_Orientation == 1;
        }

        public TextOrientation? Orientation
        {
            get
            {
                TryGetOrientation(out var v);
                return v;
            }
        }

        public bool TryGetVerticalAnchor(out VerticalAnchor? value)
        {
            if (_state_VerticalAnchor == 0)
            {
                try
                {
                    _value_VerticalAnchor = TextFrameFormatDefinition.VerticalAnchor(_element);
                    _state_VerticalAnchor = _value_VerticalAnchor == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_VerticalAnchor = 2;
                }
                catch (Exception)
                {
                    _state_VerticalAnchor = 2;
                }
            }
            value = _value_VerticalAnchor;
            return _state_VerticalAnchor == 1;
        }

        public VerticalAnchor? VerticalAnchor
        {
            get
            {
                TryGetVerticalAnchor(out var v);
                return v;
            }
        }

        /// <summary>
        /// A cached false still counts as success: TryGetWordWrap returns true with value false.
        /// Callers must therefore check the flag or HasValue rather than the truth of the value.
        /// </summary>
        public bool TryGetWordWrap(out bool? value)
        {
            if (_state_WordWrap == 0)
            {
                try
                {
                    _value_WordWrap = TextFrameFormatDefinition.WordWrap(_element);
                    _state_WordWrap = _value_WordWrap == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_WordWrap = 2;
                }
                catch (Exception)
                {
                    _state_WordWrap = 2;
                }
            }
            value = _value_WordWrap;
            return _state_WordWrap == 1;
        }

        public bool? WordWrap
        {
            get
            {
                TryGetWordWrap(out var v);
                return v;
            }
        }

        public bool TryGetBoundLeft(out float? value)
        {
            if (_state_BoundLeft == 0)
            {
                try
                {
                    _value_BoundLeft = TextFrameFormatDefinition.BoundLeft(_element);
                    _state_BoundLeft = _value_BoundLeft == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_BoundLeft = 2;
                }
                catch (Exception)
                {
                    _state_BoundLeft = 2;
                }
            }
            value = _value_BoundLeft;
            return _state_BoundLeft == 1;
        }

        public float? BoundLeft
        {
            get
            {
                TryGetBoundLeft(out var v);
                return v;
            }
        }

        public bool TryGetBoundTop(out float? value)
        {
            if (_state_BoundTop == 0)
            {
                try
                {
                    _value_BoundTop = TextFrameFormatDefinition.BoundTop(_element);
                    _state_BoundTop = _value_BoundTop == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_BoundTop = 2;
                }
                catch (Exception)
                {
                    _state_BoundTop = 2;
                }
            }
            value = _value_BoundTop;
            return _state_BoundTop == 1;
        }

        public float? BoundTop
        {
            get
            {
                TryGetBoundTop(out var v);
                return v;
            }
        }

        public bool TryGetBoundHeight(out float? value)
        {
            if (_state_BoundHeight == 0)
            {
                try
                {
                    _value_BoundHeight = TextFrameFormatDefinition.BoundHeight(_element);
                    _state_BoundHeight = _value_BoundHeight == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_BoundHeight = 2;
                }
                catch (Exception)
                {
                    _state_BoundHeight = 2;
                }
            }
            value = _value_BoundHeight;
            return _state_BoundHeight == 1;
        }

        public float? BoundHeight
        {
            get
            {
                TryGetBoundHeight(out var v);
                return v;
            }
        }

        public bool TryGetBoundWidth(out float? value)
        {
            if (_state_BoundWidth == 0)
            {
                try
                {
                    _value_BoundWidth = TextFrameFormatDefinition.BoundWidth(_element);
                    _state_BoundWidth = _value_BoundWidth == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_BoundWidth = 2;
                }
                catch (Exception)
                {
                    _state_BoundWidth = 2;
                }
            }
            value = _value_BoundWidth;
            // State 0 cannot reach this line, because the block above always moves the state to 1
            // or 2.
            return _state_BoundWidth == 1;
        }

        public float? BoundWidth
        {
            get
            {
                TryGetBoundWidth(out var v);
                return v;
            }
        }
    }
}
