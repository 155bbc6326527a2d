#pragma warning disable CS1591
using System;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// Generic implementation of <c>ICachedRunFormat</c>.
    /// This class reads all properties from the element
    /// and caches the results.
    /// </summary>
    public sealed class CachedRunFormat : ICachedRunFormat
    {
        /// <summary>
        /// Only one of the two element fields is set per instance; the TextRange2 field takes
        /// precedence wherever both are checked.
        /// </summary>
        private readonly global::Microsoft.Office.Core.TextRange2 _element_0;

        private readonly global::Microsoft.Office.Interop.PowerPoint.TextRange _element_1;


        /// <summary>
        /// 0 = Not yet attempted.
        /// 1 = Last successfully retrieved property.
        /// 2 = Property could not be retrieved.
        /// </summary>
        private byte _state_LanguageID;
        private string _value_LanguageID;

        /// <summary>
        /// The flag lets a null font be cached, so a missing or failed font read is not repeated on
        /// each access.
        /// </summary>
        private bool _cacheBuilt_Font = false;
        private CachedFont _cache_Font;

        /// <summary>
        /// Initializes a new instance of the <c>CachedRunFormat</c> class.
        /// The <paramref name="e0" /> is assumed valid upon instantiation.
        /// </summary>
        /// <param name="e0">An element of type OfficeCore.TextRange2.</param>
        /// <returns>A new instance of the <c>CachedRunFormat</c> class.</returns>
        public CachedRunFormat(
            global::Microsoft.Office.Core.TextRange2 e0)
        {
            _element_0 = e0;

        }

        /// <summary>
        /// Initializes a new instance of the <c>CachedRunFormat</c> class.
        /// The <paramref name="e0" /> is assumed valid upon instantiation.
        /// </summary>
        /// <param name="e0">An element of type OfficeInterop.TextRange.</param>
        /// <returns>A new instance of the <c>CachedRunFormat</c> class.</returns>
        public CachedRunFormat(
            global::Microsoft.Office.Interop.PowerPoint.TextRange e0)
        {
            _element_1 = e0;

        }
        /// <summary>
        /// Determines whether the <c>CachedRunFormat</c> element can retrieve the <see cref="LanguageID" /> property.
        /// </summary>
        /// <param name="value">When this method returns, contains the <see cref="LanguageID" /> value of the element that was retrieved.</param>
        /// <returns>
        ///   <c>true</c> if the <see cref="LanguageID" /> value is retrieved; Otherwise, <c>false</c>.
        /// </returns>
        public bool TryGetLanguageID(out string value)
        {
            // LanguageID is read at most once; a null result or any exception fixes the state at 2
            // for this instance.
            if (_state_LanguageID == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_LanguageID = RunFormatDefinition.LanguageID(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_LanguageID = RunFormatDefinition.LanguageID(_element_1);
                    }
                    else
                    {
                        _value_LanguageID = null;
                    }
                    _state_LanguageID = (_value_LanguageID == null ? (byte)2 : (byte)1);
                }
                catch (global::System.Runtime.InteropServices.COMException)
                {
                    _state_LanguageID = 2;
                }
                catch (global::System.Exception)
                {
                    _state_LanguageID = 2;
                }
            }
            value = _value_LanguageID;
            return (_state_LanguageID == 1);
        }
        /// <summary>
        /// Gets the <see cref="LanguageID" /> value of the element.
        /// </summary>
        /// <value>
        /// The <see cref="LanguageID" /> value of the element, if the corresponding try method succeeds;
        /// Otherwise, <c>null</c>.</value>
        public string LanguageID
        {
            get
            {
                string x;
                TryGetLanguageID(out x);
                return x;
            }
        }
        public ICachedFont Font
        {
            get
            {

                if (!this._cacheBuilt_Font)
                {
                    // The flag is set before the attempt, so one failure makes Font return null
                    // for the rest of this instance's life.
                    this._cacheBuilt_Font = true;

                    if (_element_0 != null)
                    {
                        try
                        {
                            global::Microsoft.Office.Core.Font2 entry0_ = RunFormatDefinition.Font(_element_0);
                            if (entry0_ != null)
                            {
                                this._cache_Font = new CachedFont(entry0_);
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
                            global::Microsoft.Office.Interop.PowerPoint.Font entry0_ = RunFormatDefinition.Font(_element_1);
                            if (entry0_ != null)
                            {
                                this._cache_Font = new CachedFont(entry0_);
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

                // Returns the same CachedFont instance on every access, or null if none could be
                // built.
                return this._cache_Font;
            }
        }
    }
}
#pragma warning restore CS1591
