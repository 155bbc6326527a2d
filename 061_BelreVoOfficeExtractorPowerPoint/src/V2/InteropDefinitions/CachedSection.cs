#pragma warning disable CS1591
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
using System;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// Generic implementation of <c>ICachedSection</c>.
    /// This class reads all properties from the element
    /// and caches the results.
    /// </summary>
    public sealed class CachedSection : ICachedSection
    {
        /// <summary>
        /// All section properties are read through this proxy rather than directly from an
        /// automation object.
        /// </summary>
        private readonly SectionProxy _element;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_Name;
        private string _value_Name;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_SlidesCount;
        private global::System.Nullable<int> _value_SlidesCount;

        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_FirstSlideIndex;
        private global::System.Nullable<int> _value_FirstSlideIndex;

        /// <summary>
        /// Initializes a new instance of the <c>CachedSection</c> class.
        /// The <paramref name="element" /> is assumed valid upon instantiation.
        /// </summary>
        /// <param name="element">A proxy object for SectionProperties.</param>
        /// <returns>A new instance of the <c>CachedSection</c> class.</returns>
        public CachedSection(SectionProxy element)
        {
            _element = element;
        }

        /// <summary>
        /// Gets the element of type <c>SectionProxy</c>, or <c>null</c> if the reference is invalid.
        /// </summary>
        /// <value>An element of type <c>SectionProxy</c>, if valid. Otherwise, <c>null</c>.</value>
        public SectionProxy Element
        {
            get
            {
                return _element;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedSection</c> element can retrieve the <see cref="Name" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="Name" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="Name" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetName(out string value)
        {
            // Name is read at most once; a null result or any exception is cached as state 2 and
            // not retried.
            if (_state_Name == 0)
            {
                try
                {
                    _value_Name = SectionDefinition.Name(_element);
                    _state_Name = (_value_Name == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_Name = 2;
                }
                catch (global::System.Exception)
                {
                    _state_Name = 2;
                }
            }
            value = _value_Name;
            return (_state_Name == 1);
        }
        /// <summary>
        /// Gets the <see cref="Name" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="Name" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public string Name
        {
            get
            {
                string x;
                TryGetName(out x);
                return x;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedSection</c> element can retrieve the <see cref="SlidesCount" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="SlidesCount" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="SlidesCount" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetSlidesCount(out global::System.Nullable<int> value)
        {
            // A zero count is a valid, cached success; only a null result or an exception marks
            // the count as unavailable.
            if (_state_SlidesCount == 0)
            {
                try
                {
                    _value_SlidesCount = SectionDefinition.SlidesCount(_element);
                    _state_SlidesCount = (_value_SlidesCount == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_SlidesCount = 2;
                }
                catch (global::System.Exception)
                {
                    _state_SlidesCount = 2;
                }
            }
            value = _value_SlidesCount;
            return (_state_SlidesCount == 1);
        }
        /// <summary>
        /// Gets the <see cref="SlidesCount" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="SlidesCount" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public global::System.Nullable<int> SlidesCount
        {
            get
            {
                global::System.Nullable<int> x;
                TryGetSlidesCount(out x);
                return x;
            }
        }
        /// <summary>
        /// Determines whether the <c>CachedSection</c> element can retrieve the <see cref="FirstSlideIndex" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="FirstSlideIndex" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="FirstSlideIndex" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetFirstSlideIndex(out global::System.Nullable<int> value)
        {
            // FirstSlideIndex follows the same once-only caching rule, so it reflects the section
            // as it was at the first call.
            if (_state_FirstSlideIndex == 0)
            {
                try
                {
                    _value_FirstSlideIndex = SectionDefinition.FirstSlideIndex(_element);
                    _state_FirstSlideIndex = (_value_FirstSlideIndex == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_FirstSlideIndex = 2;
                }
                catch (global::System.Exception)
                {
                    _state_FirstSlideIndex = 2;
                }
            }
            value = _value_FirstSlideIndex;
            return (_state_FirstSlideIndex == 1);
        }
        /// <summary>
        /// Gets the <see cref="FirstSlideIndex" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="FirstSlideIndex" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public global::System.Nullable<int> FirstSlideIndex
        {
            get
            {
                global::System.Nullable<int> x;
                TryGetFirstSlideIndex(out x);
                return x;
            }
        }
    }
}
#pragma warning restore CS1591
