/*
 * Wraps a PowerPoint HeadersFooters COM object and lazily reads DisplayOnTitleSlide plus four
 * child HeaderFooter objects: Header, Footer, DateAndTime and SlideNumber. Every TryGet method
 * calls HeadersFootersDefinition only while its byte state is RetrievalState_Unknown, caches the
 * raw result and records Available or NotAvailable. The four child properties then wrap the raw
 * COM object in a CachedHeaderFooter on their first read. Later reads return that same wrapper, so
 * its own per-property cache is shared by every caller of this instance.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.PowerPoint;
using Core = BelreVo.OfficeExtractor.PowerPoint.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// Cache for one HeadersFooters element; each child is wrapped once, so a slide's header and
    /// footer data is read from PowerPoint at most once per wrapper.
    /// </summary>
    public sealed class CachedHeadersFooters : ICachedHeadersFooters
    {
        /// <summary>
        /// The COM object every definition call is made on; it is never replaced after
        /// construction.
        /// </summary>
        private readonly HeadersFooters _element;

        /// <summary>
        /// Stores the element unchecked; any exception a null element causes later is caught inside
        /// the TryGet methods.
        /// </summary>
        public CachedHeadersFooters(HeadersFooters element)
        {
            _element = element;
        }

        public HeadersFooters Element
        {
            get => _element;
        }
        
        // Accessors

        private byte    _state_DisplayOnTitleSlide;
        private bool?   _value_DisplayOnTitleSlide;
        /// <summary>
        /// A nullable bool result whose HasValue decides availability, so a false value still
        /// counts as Available.
        /// </summary>
        public bool TryGetDisplayOnTitleSlide(out bool? value)
        {
            if (this._state_DisplayOnTitleSlide == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_DisplayOnTitleSlide = HeadersFootersDefinition.DisplayOnTitleSlide(_element);
                    this._state_DisplayOnTitleSlide = (!this._value_DisplayOnTitleSlide.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    // A COMException becomes NotAvailable and is not retried.
                    this._state_DisplayOnTitleSlide = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    // Other exceptions defer to the shared flag; if it is false the state is
                    // Available while the value field stays unassigned.
                    this._state_DisplayOnTitleSlide = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_DisplayOnTitleSlide;
            return (this._state_DisplayOnTitleSlide == Core.Constants.RetrievalState_Available);
        }

        public bool? DisplayOnTitleSlide
        {
            get
            {
                TryGetDisplayOnTitleSlide(out bool? value);
                return value;
            }
        }

        /// <summary>
        /// Four fields per child: the retrieval state, the raw COM result, a flag saying the
        /// wrapper was attempted, and the wrapper itself.
        /// </summary>
        private            byte             _state_Header;
        private            HeaderFooter     _value_Header;
        private            bool             _cacheBuilt_Header;
        private CachedHeaderFooter _cache_Header;
        /// <summary>
        /// Returns the raw interop HeaderFooter, not the cached wrapper; the Header property builds
        /// the wrapper from this result.
        /// </summary>
        public bool TryGetHeader(out HeaderFooter value)
        {
            if (this._state_Header == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_Header = HeadersFootersDefinition.Header(_element);
                    // A null COM result is NotAvailable, so a header PowerPoint does not supply is
                    // never wrapped.
                    this._state_Header = (this._value_Header == null ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_Header = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_Header = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_Header;
            return (this._state_Header == Core.Constants.RetrievalState_Available);
        }
        /// <summary>
        /// Builds the CachedHeaderFooter on the first read and returns the same instance
        /// afterwards, or null if no header was obtained.
        /// </summary>
        public ICachedHeaderFooter Header
        {
            get
            {
                if (!this._cacheBuilt_Header)
                {
                    // The flag is set before the attempt, so if TryGetHeader fails, the attempt is
                    // not repeated and every later read returns null.
                    this._cacheBuilt_Header = true;
                    // The extra null test is needed because the exceptional path can report
                    // Available with a null value when the shared flag is false; without it a
                    // wrapper around null would be created.
                    if (TryGetHeader(out HeaderFooter value) && value != null)
                    {
                        // Only one wrapper is ever created, so its lazily filled fields are reused
                        // by all readers of Header.
                        this._cache_Header = new CachedHeaderFooter(value);
                    }
                }

                return this._cache_Header;
            }
        }

        private            byte             _state_Footer;
        private            HeaderFooter     _value_Footer;
        private            bool             _cacheBuilt_Footer;
        private CachedHeaderFooter _cache_Footer;
        /// <summary>
        /// Same fetch as TryGetHeader, with separate Footer fields so reading one child never fills
        /// or blocks another.
        /// </summary>
        public bool TryGetFooter(out HeaderFooter value)
        {
            if (this._state_Footer == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_Footer = HeadersFootersDefinition.Footer(_element);
                    this._state_Footer = (this._value_Footer == null ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_Footer = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_Footer = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_Footer;
            return (this._state_Footer == Core.Constants.RetrievalState_Available);
        }
        /// <summary>
        /// Wrapper built on first read from TryGetFooter; null from then on if the footer was
        /// unavailable.
        /// </summary>
        public ICachedHeaderFooter Footer
        {
            get
            {
                if (!this._cacheBuilt_Footer)
                {
                    this._cacheBuilt_Footer = true;
                    if (TryGetFooter(out HeaderFooter value) && value != null)
                    {
                        this._cache_Footer = new CachedHeaderFooter(value);
                    }
                }

                return this._cache_Footer;
            }
        }

        private            byte             _state_DateAndTime;
        private            HeaderFooter     _value_DateAndTime;
        private            bool             _cacheBuilt_DateAndTime;
        private CachedHeaderFooter _cache_DateAndTime;
        /// <summary>
        /// Raw DateAndTime HeaderFooter, fetched and cached with its own state independent of the
        /// other children.
        /// </summary>
        public bool TryGetDateAndTime(out HeaderFooter value)
        {
            if (this._state_DateAndTime == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_DateAndTime = HeadersFootersDefinition.DateAndTime(_element);
                    this._state_DateAndTime = (this._value_DateAndTime == null ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_DateAndTime = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_DateAndTime = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_DateAndTime;
            return (this._state_DateAndTime == Core.Constants.RetrievalState_Available);
        }
        /// <summary>
        /// Wraps DateAndTime once; its date format can then be read through the wrapper's Format
        /// and UseFormat.
        /// </summary>
        public ICachedHeaderFooter DateAndTime
        {
            get
            {
                if (!this._cacheBuilt_DateAndTime)
                {
                    this._cacheBuilt_DateAndTime = true;
                    if (TryGetDateAndTime(out HeaderFooter value) && value != null)
                    {
                        this._cache_DateAndTime = new CachedHeaderFooter(value);
                    }
                }

                return this._cache_DateAndTime;
            }
        }

        private            byte             _state_SlideNumber;
        private            HeaderFooter     _value_SlideNumber;
        private            bool             _cacheBuilt_SlideNumber;
        private CachedHeaderFooter _cache_SlideNumber;
        /// <summary>
        /// Raw SlideNumber HeaderFooter, retrieved once while its state is Unknown.
        /// </summary>
        public bool TryGetSlideNumber(out HeaderFooter value)
        {
            if (this._state_SlideNumber == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_SlideNumber = HeadersFootersDefinition.SlideNumber(_element);
                    this._state_SlideNumber = (this._value_SlideNumber == null ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_SlideNumber = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_SlideNumber = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_SlideNumber;
            return (this._state_SlideNumber == Core.Constants.RetrievalState_Available);
        }
        /// <summary>
        /// Returns the single SlideNumber wrapper, or null when retrieval failed or yielded
        /// nothing.
        /// </summary>
        public ICachedHeaderFooter SlideNumber
        {
            get
            {
                if (!this._cacheBuilt_SlideNumber)
                {
                    this._cacheBuilt_SlideNumber = true;
                    if (TryGetSlideNumber(out HeaderFooter value) && value != null)
                    {
                        this._cache_SlideNumber = new CachedHeaderFooter(value);
                    }
                }

                return this._cache_SlideNumber;
            }
        }
    }
}
