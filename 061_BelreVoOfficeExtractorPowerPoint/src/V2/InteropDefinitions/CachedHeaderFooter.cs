/*
 * Wraps one PowerPoint HeaderFooter COM object and reads four of its properties lazily through
 * HeaderFooterDefinition: Text, Visible, UseFormat and Format. Each property has its own value
 * field and byte retrieval state. A TryGet method calls the definition only while that state is
 * RetrievalState_Unknown, then records Available, or NotAvailable on a null result or a
 * COMException. Once the state has moved on, later reads come from the fields instead of
 * PowerPoint. Each plain property calls its TryGet and returns only the value, dropping the
 * success flag. Nothing here writes back to the COM object.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.PowerPoint;
using Core = BelreVo.OfficeExtractor.PowerPoint.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// Read-only cache over a single HeaderFooter; each property is fetched at most once while its
    /// state stays out of RetrievalState_Unknown.
    /// </summary>
    public sealed class CachedHeaderFooter : ICachedHeaderFooter
    {
        /// <summary>
        /// The wrapped COM object that every definition call reads from; readonly, so the cached
        /// fields always describe this one element.
        /// </summary>
        private readonly HeaderFooter _element;

        /// <summary>
        /// No null check: if a null element makes a definition call throw, the TryGet method
        /// catches it and turns it into a retrieval state.
        /// </summary>
        public CachedHeaderFooter(HeaderFooter element)
        {
            _element = element;
        }

        /// <summary>
        /// Raw element for callers needing members not cached here; reads through it bypass the
        /// cache and go straight to PowerPoint.
        /// </summary>
        public HeaderFooter Element
        {
            get => _element;
        }
        
        // Accessors

        private byte    _state_Text;
        private string  _value_Text;
        /// <summary>
        /// Text uses a reference-type check: a null string means NotAvailable, and an empty string
        /// is non-null, so it counts as Available.
        /// </summary>
        public bool TryGetText(out string value)
        {
            if (this._state_Text == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_Text = HeaderFooterDefinition.Text(_element);
                    this._state_Text = (this._value_Text == null ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    // A COMException is stored as NotAvailable, so the failing call is not retried
                    // on later reads.
                    this._state_Text = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    // For any other exception the shared flag decides the state; when the flag is
                    // false the state becomes Available while the value field was never assigned,
                    // so a first call returns true with a null value.
                    this._state_Text = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            // The out value is assigned on every path, including when the method returns false, so
            // callers always receive the cached field.
            value = this._value_Text;
            return (this._state_Text == Core.Constants.RetrievalState_Available);
        }

        /// <summary>
        /// Null here can mean unavailable, a failed fetch or a real null; call TryGetText to tell
        /// them apart.
        /// </summary>
        public string Text
        {
            get
            {
                TryGetText(out string value);
                return value;
            }
        }

        private byte    _state_Visible;
        private bool?   _value_Visible;
        /// <summary>
        /// Same pattern for a nullable bool: HasValue takes the place of the null check, so false
        /// is a valid Available result.
        /// </summary>
        public bool TryGetVisible(out bool? value)
        {
            if (this._state_Visible == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_Visible = HeaderFooterDefinition.Visible(_element);
                    // Example: if PowerPoint reports Visible as false, HasValue is true and the
                    // state becomes Available; only a value-less result is NotAvailable.
                    this._state_Visible = (!this._value_Visible.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_Visible = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_Visible = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_Visible;
            return (this._state_Visible == Core.Constants.RetrievalState_Available);
        }

        public bool? Visible
        {
            get
            {
                TryGetVisible(out bool? value);
                return value;
            }
        }

        private byte    _state_UseFormat;
        private bool?   _value_UseFormat;
        /// <summary>
        /// UseFormat follows the Visible pattern, with its own state and value fields, so reading
        /// one never fills the other.
        /// </summary>
        public bool TryGetUseFormat(out bool? value)
        {
            if (this._state_UseFormat == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_UseFormat = HeaderFooterDefinition.UseFormat(_element);
                    this._state_UseFormat = (!this._value_UseFormat.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_UseFormat = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_UseFormat = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_UseFormat;
            return (this._state_UseFormat == Core.Constants.RetrievalState_Available);
        }

        public bool? UseFormat
        {
            get
            {
                TryGetUseFormat(out bool? value);
                return value;
            }
        }

        private byte                            _state_Format;
        private Core.Schema.Enums.DateTimeFormat?   _value_Format;
        /// <summary>
        /// Format is stored as the project's own nullable DateTimeFormat enum, so callers compare
        /// against Core.Schema.Enums members, not the interop enum.
        /// </summary>
        public bool TryGetFormat(out Core.Schema.Enums.DateTimeFormat? value)
        {
            if (this._state_Format == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_Format = HeaderFooterDefinition.Format(_element);
                    this._state_Format = (!this._value_Format.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_Format = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_Format = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_Format;
            return (this._state_Format == Core.Constants.RetrievalState_Available);
        }

        /// <summary>
        /// Returns null whenever TryGetFormat found no value, including after a caught exception.
        /// </summary>
        public Core.Schema.Enums.DateTimeFormat? Format
        {
            get
            {
                TryGetFormat(out Core.Schema.Enums.DateTimeFormat? value);
                return value;
            }
        }
    }
}
