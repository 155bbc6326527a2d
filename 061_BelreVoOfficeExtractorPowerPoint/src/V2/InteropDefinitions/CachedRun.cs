#pragma warning disable CS1591
using System;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// Generic implementation of <c>ICachedRun</c>.
    /// This class reads all properties from the element
    /// and caches the results.
    /// </summary>
    public sealed class CachedRun : ICachedRun
    {
        /// <summary>
        /// At most one of the two element fields is set, depending on which constructor was used;
        /// every reader checks _element_0 first and only falls back to _element_1 when it is null.
        /// </summary>
        private readonly global::Microsoft.Office.Core.TextRange2 _element_0;

        private readonly global::Microsoft.Office.Interop.PowerPoint.TextRange _element_1;

        /// <summary>
        /// Context values are supplied by the creator and never read from the element, so they stay
        /// null unless the caller passed them in.
        /// </summary>
        private readonly ICachedParagraph _ctx_parentParagraph;
        private readonly ICachedTextFrame _ctx_parentTextFrame;
        private readonly global::System.Nullable<int> _ctx_index;


        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_Text;
        private string _value_Text;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_Start;
        private global::System.Nullable<int> _value_Start;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_Length;
        private global::System.Nullable<int> _value_Length;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_BoundLeft;
        private global::System.Nullable<float> _value_BoundLeft;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_BoundTop;
        private global::System.Nullable<float> _value_BoundTop;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_BoundHeight;
        private global::System.Nullable<float> _value_BoundHeight;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_BoundWidth;
        private global::System.Nullable<float> _value_BoundWidth;

        /// <summary>
        /// A separate built flag is used because a null _cache_RunFormat is a valid cached result
        /// (no format or a failed read); without the flag the automation call would repeat on every
        /// access.
        /// </summary>
        private bool _cacheBuilt_RunFormat = false;
        private CachedRunFormat _cache_RunFormat;

        /// <summary>
        /// Initializes a new instance of the <c>CachedRun</c> class.
        /// The <paramref name="e0" /> is assumed valid upon instantiation.
        /// </summary>
        /// <param name="e0">An element of type OfficeCore.TextRange2.</param>
        /// <param name="parentParagraph">The immediate parent paragraph of the element.</param>
        /// <param name="parentTextFrame">The immediate parent text frame of the element.</param>
        /// <param name="index">The element's index within the parent element.</param>
        /// <returns>A new instance of the <c>CachedRun</c> class.</returns>
        public CachedRun(
            global::Microsoft.Office.Core.TextRange2 e0,
            ICachedParagraph parentParagraph = null,
            ICachedTextFrame parentTextFrame = null,
            int? index = null)
        {
            // Passing a null TextRange2 leaves both element fields null, in which case every
            // property reports "not available" without touching automation.
            _element_0 = e0;

            _ctx_parentParagraph = parentParagraph;
            _ctx_parentTextFrame = parentTextFrame;
            _ctx_index = index;

        }

        /// <summary>
        /// Initializes a new instance of the <c>CachedRun</c> class.
        /// The <paramref name="e0" /> is assumed valid upon instantiation.
        /// </summary>
        /// <param name="e0">An element of type OfficeInterop.TextRange.</param>
        /// <param name="parentParagraph">The immediate parent paragraph of the element.</param>
        /// <param name="parentTextFrame">The immediate parent text frame of the element.</param>
        /// <param name="index">The element's index within the parent element.</param>
        /// <returns>A new instance of the <c>CachedRun</c> class.</returns>
        public CachedRun(
            global::Microsoft.Office.Interop.PowerPoint.TextRange e0,
            ICachedParagraph parentParagraph = null,
            ICachedTextFrame parentTextFrame = null,
            int? index = null)
        {
            _element_1 = e0;

            _ctx_parentParagraph = parentParagraph;
            _ctx_parentTextFrame = parentTextFrame;
            _ctx_index = index;

        }
        /// <summary>
        /// Gets the immediate parent paragraph of this element, if one is available.
        /// </summary>
        /// <value>The immediate parent element, if available; otherwise, <c>null</c> </value>
        public ICachedParagraph ParentParagraph
        {
            get
            {
                return _ctx_parentParagraph;
            }
        }

        /// <summary>
        /// Gets the immediate parent text frame of this element, if one is available.
        /// </summary>
        /// <value>The immediate parent text frame, if available; otherwise, <c>null</c> </value>
        public ICachedTextFrame ParentTextFrame
        {
            get
            {
                return _ctx_parentTextFrame;
            }
        }

        /// <summary>
        /// Gets the element's index within the parent element, if one is available.
        /// </summary>
        /// <value>The element's index, if available; otherwise, <c>null</c> </value>
        public int? Index
        {
            get
            {
                return _ctx_index;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedRun</c> element can retrieve the <see cref="Text" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="Text" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="Text" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetText(out string value)
        {
            // The read happens at most once per instance; a later call returns the cached text and
            // success flag without asking the application again.
            if (_state_Text == 0)
            {
                try
                {
                    // The TextRange2 path takes precedence; the older TextRange path is used only
                    // when no TextRange2 was supplied.
                    if (_element_0 != null)
                    {
                        _value_Text = RunDefinition.Text(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_Text = RunDefinition.Text(_element_1);
                    }
                    else
                    {
                        // With no element at all the value is null, which the next line turns into
                        // state 2, so the failure is cached like any other.
                        _value_Text = null;
                    }
                    // Null text counts as a failure, whereas an empty string counts as success and
                    // is returned with true.
                    _state_Text = (_value_Text == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_Text = 2;
                }
                catch (global::System.Exception)
                {
                    _state_Text = 2;
                }
            }
            value = _value_Text;
            return (_state_Text == 1);
        }
        /// <summary>
        /// Gets the <see cref="Text" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="Text" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public string Text
        {
            get
            {
                // The property returns the same cached value as the try method and discards the
                // success flag.
                string x;
                TryGetText(out x);
                return x;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedRun</c> element can retrieve the <see cref="Start" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="Start" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="Start" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetStart(out global::System.Nullable<int> value)
        {
            // Start is cached once per instance with the same element precedence and failure rules
            // as Text.
            if (_state_Start == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_Start = RunDefinition.Start(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_Start = RunDefinition.Start(_element_1);
                    }
                    else
                    {
                        _value_Start = null;
                    }
                    // A null Start is stored as state 2, so the try method returns false and the
                    // property returns null.
                    _state_Start = (_value_Start == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_Start = 2;
                }
                catch (global::System.Exception)
                {
                    _state_Start = 2;
                }
            }
            value = _value_Start;
            return (_state_Start == 1);
        }
        /// <summary>
        /// Gets the <see cref="Start" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="Start" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public global::System.Nullable<int> Start
        {
            get
            {
                global::System.Nullable<int> x;
                TryGetStart(out x);
                return x;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedRun</c> element can retrieve the <see cref="Length" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="Length" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="Length" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetLength(out global::System.Nullable<int> value)
        {
            // Length is cached once per instance with the same element precedence and failure
            // rules as Text.
            if (_state_Length == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_Length = RunDefinition.Length(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_Length = RunDefinition.Length(_element_1);
                    }
                    else
                    {
                        _value_Length = null;
                    }
                    _state_Length = (_value_Length == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_Length = 2;
                }
                catch (global::System.Exception)
                {
                    _state_Length = 2;
                }
            }
            value = _value_Length;
            return (_state_Length == 1);
        }
        /// <summary>
        /// Gets the <see cref="Length" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="Length" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public global::System.Nullable<int> Length
        {
            get
            {
                global::System.Nullable<int> x;
                TryGetLength(out x);
                return x;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedRun</c> element can retrieve the <see cref="BoundLeft" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="BoundLeft" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="BoundLeft" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetBoundLeft(out global::System.Nullable<float> value)
        {
            // The four bound properties are each read and cached independently, so one can succeed
            // while another fails.
            if (_state_BoundLeft == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_BoundLeft = RunDefinition.BoundLeft(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_BoundLeft = RunDefinition.BoundLeft(_element_1);
                    }
                    else
                    {
                        _value_BoundLeft = null;
                    }
                    // A null bound value is stored as state 2 and is not retried.
                    _state_BoundLeft = (_value_BoundLeft == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_BoundLeft = 2;
                }
                catch (global::System.Exception)
                {
                    _state_BoundLeft = 2;
                }
            }
            value = _value_BoundLeft;
            return (_state_BoundLeft == 1);
        }
        /// <summary>
        /// Gets the <see cref="BoundLeft" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="BoundLeft" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public global::System.Nullable<float> BoundLeft
        {
            get
            {
                global::System.Nullable<float> x;
                TryGetBoundLeft(out x);
                return x;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedRun</c> element can retrieve the <see cref="BoundTop" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="BoundTop" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="BoundTop" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetBoundTop(out global::System.Nullable<float> value)
        {
            // Same once-only, TextRange2-first rule as BoundLeft.
            if (_state_BoundTop == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_BoundTop = RunDefinition.BoundTop(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_BoundTop = RunDefinition.BoundTop(_element_1);
                    }
                    else
                    {
                        _value_BoundTop = null;
                    }
                    _state_BoundTop = (_value_BoundTop == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_BoundTop = 2;
                }
                catch (global::System.Exception)
                {
                    _state_BoundTop = 2;
                }
            }
            value = _value_BoundTop;
            return (_state_BoundTop == 1);
        }
        /// <summary>
        /// Gets the <see cref="BoundTop" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="BoundTop" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public global::System.Nullable<float> BoundTop
        {
            get
            {
                global::System.Nullable<float> x;
                TryGetBoundTop(out x);
                return x;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedRun</c> element can retrieve the <see cref="BoundHeight" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="BoundHeight" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="BoundHeight" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetBoundHeight(out global::System.Nullable<float> value)
        {
            // Same once-only, TextRange2-first rule as BoundLeft.
            if (_state_BoundHeight == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_BoundHeight = RunDefinition.BoundHeight(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_BoundHeight = RunDefinition.BoundHeight(_element_1);
                    }
                    else
                    {
                        _value_BoundHeight = null;
                    }
                    _state_BoundHeight = (_value_BoundHeight == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_BoundHeight = 2;
                }
                catch (global::System.Exception)
                {
                    _state_BoundHeight = 2;
                }
            }
            value = _value_BoundHeight;
            return (_state_BoundHeight == 1);
        }
        /// <summary>
        /// Gets the <see cref="BoundHeight" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="BoundHeight" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public global::System.Nullable<float> BoundHeight
        {
            get
            {
                global::System.Nullable<float> x;
                TryGetBoundHeight(out x);
                return x;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedRun</c> element can retrieve the <see cref="BoundWidth" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="BoundWidth" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="BoundWidth" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetBoundWidth(out global::System.Nullable<float> value)
        {
            // Same once-only, TextRange2-first rule as BoundLeft.
            if (_state_BoundWidth == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_BoundWidth = RunDefinition.BoundWidth(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_BoundWidth = RunDefinition.BoundWidth(_element_1);
                    }
                    else
                    {
                        _value_BoundWidth = null;
                    }
                    _state_BoundWidth = (_value_BoundWidth == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_BoundWidth = 2;
                }
                catch (global::System.Exception)
                {
                    _state_BoundWidth = 2;
                }
            }
            value = _value_BoundWidth;
            return (_state_BoundWidth == 1);
        }
        /// <summary>
        /// Gets the <see cref="BoundWidth" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="BoundWidth" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public global::System.Nullable<float> BoundWidth
        {
            get
            {
                global::System.Nullable<float> x;
                TryGetBoundWidth(out x);
                return x;
            }
        }
        /// <summary>
        /// Builds the run format wrapper lazily on first access and returns the same instance, or
        /// null, on every later access.
        /// </summary>
        public ICachedRunFormat RunFormat
        {
            get
            {

                if (!this._cacheBuilt_RunFormat)
                {
                    // The flag is set before the automation call, so a call that throws or returns
                    // null is still treated as built and is never attempted again.
                    this._cacheBuilt_RunFormat = true;

                    if (_element_0 != null)
                    {
                        try
                        {
                            global::Microsoft.Office.Core.TextRange2 entry0_ = RunDefinition.RunFormat(_element_0);
                            if (entry0_ != null)
                            {
                                // The format wrapper is built from the range returned by the
                                // definition call, and it uses the same element type as this run.
                                this._cache_RunFormat = new CachedRunFormat(entry0_);
                            }
                        }
                        catch (global::System.Runtime.InteropServices.COMException)
                        {
                        }
                        catch (global::System.Exception)
                        {
                        }
                    }
                    else if (_element_1 != null)
                    {
                        try
                        {
                            global::Microsoft.Office.Interop.PowerPoint.TextRange entry0_ = RunDefinition.RunFormat(_element_1);
                            if (entry0_ != null)
                            {
                                this._cache_RunFormat = new CachedRunFormat(entry0_);
                            }
                        }
                        catch (global::System.Runtime.InteropServices.COMException)
                        {
                        }
                        catch (global::System.Exception)
                        {
                        }
                    }

                }

                // Callers must handle null here: it means no element was supplied, the call
                // returned null, or the call threw.
                return this._cache_RunFormat;
            }
        }
    }
}
#pragma warning restore CS1591
