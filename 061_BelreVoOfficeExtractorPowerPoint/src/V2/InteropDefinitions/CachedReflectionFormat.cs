#pragma warning disable CS1591
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using System;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// Generic implementation of <c>ICachedReflectionFormat</c>.
    /// This class reads all properties from the element
    /// and caches the results.
    /// </summary>
    public sealed class CachedReflectionFormat : ICachedReflectionFormat
    {
        /// <summary>
        /// The wrapped automation object is held for the life of this wrapper; this class never
        /// releases it.
        /// </summary>
        private readonly global::Microsoft.Office.Core.ReflectionFormat _element;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_Type;
        private global::System.Nullable<ReflectionType> _value_Type;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_Transparency;
        private global::System.Nullable<float> _value_Transparency;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_Size;
        private global::System.Nullable<float> _value_Size;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_Blur;
        private global::System.Nullable<float> _value_Blur;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_Offset;
        private global::System.Nullable<float> _value_Offset;

        /// <summary>
        /// Initializes a new instance of the <c>CachedReflectionFormat</c> class.
        /// The <paramref name="element" /> is assumed valid upon instantiation.
        /// </summary>
        /// <param name="element">A COM object of type <c>ReflectionFormat</c>.</param>
        /// <returns>A new instance of the <c>CachedReflectionFormat</c> class.</returns>
        public CachedReflectionFormat(global::Microsoft.Office.Core.ReflectionFormat element)
        {
            _element = element;
        }

        /// <summary>
        /// Gets the element of type <c>ReflectionFormat</c>, or <c>null</c> if the reference is invalid.
        /// </summary>
        /// <value>An element of type <c>ReflectionFormat</c>, if valid. Otherwise, <c>null</c>.</value>
        public global::Microsoft.Office.Core.ReflectionFormat Element
        {
            get
            {
                return _element;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedReflectionFormat</c> element can retrieve the <see cref="Type" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="Type" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="Type" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetType(out global::System.Nullable<ReflectionType> value)
        {
            // The state byte gates the automation call, so the underlying property is read at most
            // once per instance; later calls return the cached outcome even if the document has
            // since changed.
            if (_state_Type == 0)
            {
                try
                {
                    _value_Type = ReflectionFormatDefinition.Type(_element);
                    // A null result is recorded as state 2, so an element that reports no value is
                    // treated the same as one whose read threw, and the try method returns false
                    // for both.
                    _state_Type = (_value_Type == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    // COM failures are caught separately from other exceptions, but both branches
                    // end in state 2, so no exception from the definition call ever reaches the
                    // caller.
                    _state_Type = 2;
                }
                catch (global::System.Exception)
                {
                    _state_Type = 2;
                }
            }
            // The out value is assigned on every path; after a failure it holds whatever
            // _value_Type last held, which is null because the field is only written by a call
            // that returned.
            value = _value_Type;
            return (_state_Type == 1);
        }
        /// <summary>
        /// Gets the <see cref="Type" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="Type" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public global::System.Nullable<ReflectionType> Type
        {
            get
            {
                // The property ignores the success flag and returns only the value, so a caller
                // cannot tell an unread value from a failed read; use the try method when that
                // difference matters.
                global::System.Nullable<ReflectionType> x;
                TryGetType(out x);
                return x;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedReflectionFormat</c> element can retrieve the <see cref="Transparency" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="Transparency" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="Transparency" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetTransparency(out global::System.Nullable<float> value)
        {
            // Same once-only rule as Type: after the first attempt, success or failure is fixed
            // for the lifetime of this instance.
            if (_state_Transparency == 0)
            {
                try
                {
                    _value_Transparency = ReflectionFormatDefinition.Transparency(_element);
                    // A null from the definition call means "not available" and will not be
                    // retried.
                    _state_Transparency = (_value_Transparency == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_Transparency = 2;
                }
                catch (global::System.Exception)
                {
                    _state_Transparency = 2;
                }
            }
            value = _value_Transparency;
            return (_state_Transparency == 1);
        }
        /// <summary>
        /// Gets the <see cref="Transparency" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="Transparency" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public global::System.Nullable<float> Transparency
        {
            get
            {
                global::System.Nullable<float> x;
                TryGetTransparency(out x);
                return x;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedReflectionFormat</c> element can retrieve the <see cref="Size" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="Size" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="Size" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetSize(out global::System.Nullable<float> value)
        {
            // Same once-only caching rule; a failed read of Size stays failed until a new wrapper
            // is built.
            if (_state_Size == 0)
            {
                try
                {
                    _value_Size = ReflectionFormatDefinition.Size(_element);
                    _state_Size = (_value_Size == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_Size = 2;
                }
                catch (global::System.Exception)
                {
                    _state_Size = 2;
                }
            }
            value = _value_Size;
            return (_state_Size == 1);
        }
        /// <summary>
        /// Gets the <see cref="Size" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="Size" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public global::System.Nullable<float> Size
        {
            get
            {
                global::System.Nullable<float> x;
                TryGetSize(out x);
                return x;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedReflectionFormat</c> element can retrieve the <see cref="Blur" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="Blur" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="Blur" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetBlur(out global::System.Nullable<float> value)
        {
            // Same once-only caching rule; a failed read of Blur stays failed until a new wrapper
            // is built.
            if (_state_Blur == 0)
            {
                try
                {
                    _value_Blur = ReflectionFormatDefinition.Blur(_element);
                    _state_Blur = (_value_Blur == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_Blur = 2;
                }
                catch (global::System.Exception)
                {
                    _state_Blur = 2;
                }
            }
            value = _value_Blur;
            return (_state_Blur == 1);
        }
        /// <summary>
        /// Gets the <see cref="Blur" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="Blur" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public global::System.Nullable<float> Blur
        {
            get
            {
                global::System.Nullable<float> x;
                TryGetBlur(out x);
                return x;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedReflectionFormat</c> element can retrieve the <see cref="Offset" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="Offset" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="Offset" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetOffset(out global::System.Nullable<float> value)
        {
            // Same once-only caching rule; a failed read of Offset stays failed until a new
            // wrapper is built.
            if (_state_Offset == 0)
            {
                try
                {
                    _value_Offset = ReflectionFormatDefinition.Offset(_element);
                    _state_Offset = (_value_Offset == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_Offset = 2;
                }
                catch (global::System.Exception)
                {
                    _state_Offset = 2;
                }
            }
            value = _value_Offset;
            return (_state_Offset == 1);
        }
        /// <summary>
        /// Gets the <see cref="Offset" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="Offset" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public global::System.Nullable<float> Offset
        {
            get
            {
                global::System.Nullable<float> x;
                TryGetOffset(out x);
                return x;
            }
        }
    }
}
#pragma warning restore CS1591
