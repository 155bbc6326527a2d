/*
 * Wraps one Office ThemeColorScheme and memoizes its twelve string-valued color slots: Dark1,
 * Light1, Dark2, Light2, six accents, Hyperlink and FollowedHyperlink. Each slot is read through
 * ColorSchemeDefinition the first time it is requested. Each slot pairs a byte state field with a
 * value field, and its TryGet method fills both on the first call. Once the state is 1 or 2, the
 * read is not repeated. The matching property calls that TryGet method and returns the cached
 * string, or null. Slots share nothing but the wrapped element, so they can be read in any order.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Utilities;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// A result, including a failed read, stays fixed for the life of the instance. Reading the
    /// element afresh needs a new CachedColorScheme.
    /// </summary>
    public sealed class CachedColorScheme : ICachedColorScheme
    {
        /// <summary>
        /// Set once by the constructor and never replaced; every slot read passes this same element
        /// to ColorSchemeDefinition.
        /// </summary>
        private readonly ThemeColorScheme _element;
        /// <summary>
        /// State encoding used by every _state_ field in this class: 0 means not yet read, 1 means
        /// a non-null value was read, and 2 means the read returned null or threw.
        /// </summary>
        private byte _state_Dark1;
        /// <summary>
        /// Stays null until a read succeeds, and stays null after a read that throws, because the
        /// assignment never completes.
        /// </summary>
        private string _value_Dark1;
        private byte _state_Light1;
        private string _value_Light1;
        private byte _state_Dark2;
        private string _value_Dark2;
        private byte _state_Light2;
        private string _value_Light2;
        private byte _state_Accent1;
        private string _value_Accent1;
        private byte _state_Accent2;
        private string _value_Accent2;
        private byte _state_Accent3;
        private string _value_Accent3;
        private byte _state_Accent4;
        private string _value_Accent4;
        private byte _state_Accent5;
        private string _value_Accent5;
        private byte _state_Accent6;
        private string _value_Accent6;
        private byte _state_Hyperlink;
        private string _value_Hyperlink;
        private byte _state_FollowedHyperlink;
        private string _value_FollowedHyperlink;

        /// <summary>
        /// No value is read here; every state field starts at 0, so nothing is fetched until a
        /// getter or TryGet method is first called. The element is stored without a null check.
        /// </summary>
        public CachedColorScheme(ThemeColorScheme element)
        {
            _element = element;
        }

        public ThemeColorScheme Element => _element;

        public bool TryGetDark1(out string value)
        {
            // Only state 0 starts a read; with state 1 or 2 the cached outcome is returned without
            // touching the element.
            if (_state_Dark1 == 0)
            {
                try
                {
                    _value_Dark1 = ColorSchemeDefinition.Dark1(_element);
                    // A null result counts as a failure, so TryGetDark1 returns true only for a
                    // non-null string.
                    _state_Dark1 = _value_Dark1 == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    // COM errors and all other exceptions both end in state 2. Because that state
                    // is kept, a slot that threw once keeps returning false and is never retried.
                    _state_Dark1 = 2;
                }
                catch (Exception)
                {
                    _state_Dark1 = 2;
                }
            }
            // When false is returned, value is null, since the field was either assigned null or
            // never assigned.
            value = _value_Dark1;
            return _state_Dark1 == 1;
        }

        /// <summary>
        /// Gives null both for a failed read and for a null result; TryGetDark1 returns the same
        /// string together with a success flag.
        /// </summary>
        public string Dark1 => TryGetDark1(out var value) ? value : default;
        public bool TryGetLight1(out string value)
        {
            if (_state_Light1 == 0)
            {
                try
                {
                    _value_Light1 = ColorSchemeDefinition.Light1(_element);
                    _state_Light1 = _value_Light1 == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_Light1 = 2;
                }
                catch (Exception)
                {
                    _state_Light1 = 2;
                }
            }
            value = _value_Light1;
            return _state_Light1 == 1;
        }

        public string Light1 => TryGetLight1(out var value) ? value : default;
        public bool TryGetDark2(out string value)
        {
            if (_state_Dark2 == 0)
            {
                try
                {
                    // Each slot calls its own ColorSchemeDefinition method, so a failure in one
                    // color leaves the others unaffected.
                    _value_Dark2 = ColorSchemeDefinition.Dark2(_element);
                    _state_Dark2 = _value_Dark2 == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_Dark2 = 2;
                }
                catch (Exception)
                {
                    _state_Dark2 = 2;
                }
            }
            value = _value_Dark2;
            return _state_Dark2 == 1;
        }

        public string Dark2 => TryGetDark2(out var value) ? value : default;
        public bool TryGetLight2(out string value)
        {
            if (_state_Light2 == 0)
            {
                try
                {
                    _value_Light2 = ColorSchemeDefinition.Light2(_element);
                    _state_Light2 = _value_Light2 == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_Light2 = 2;
                }
                catch (Exception)
                {
                    _state_Light2 = 2;
                }
            }
            value = _value_Light2;
            return _state_Light2 == 1;
        }

        public string Light2 => TryGetLight2(out var value) ? value : default;
        public bool TryGetAccent1(out string value)
        {
            if (_state_Accent1 == 0)
            {
                try
                {
                    // Example: if the first call reads a string, the state becomes 1, and this and
                    // every later call return true with that string. If the read throws, the state
                    // becomes 2, and every call returns false with null.
                    _value_Accent1 = ColorSchemeDefinition.Accent1(_element);
                    _state_Accent1 = _value_Accent1 == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_Accent1 = 2;
                }
                catch (Exception)
                {
                    _state_Accent1 = 2;
                }
            }
            value = _value_Accent1;
            return _state_Accent1 == 1;
        }

        public string Accent1 => TryGetAccent1(out var value) ? value : default;
        public bool TryGetAccent2(out string value)
        {
            if (_state_Accent2 == 0)
            {
                try
                {
                    _value_Accent2 = ColorSchemeDefinition.Accent2(_element);
                    _state_Accent2 = _value_Accent2 == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_Accent2 = 2;
                }
                catch (Exception)
                {
                    _state_Accent2 = 2;
                }
            }
            value = _value_Accent2;
            return _state_Accent2 == 1;
        }

        public string Accent2 => TryGetAccent2(out var value) ? value : default;
        public bool TryGetAccent3(out string value)
        {
            if (_state_Accent3 == 0)
            {
                try
                {
                    _value_Accent3 = ColorSchemeDefinition.Accent3(_element);
                    _state_Accent3 = _value_Accent3 == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_Accent3 = 2;
                }
                catch (Exception)
                {
                    _state_Accent3 = 2;
                }
            }
            value = _value_Accent3;
            return _state_Accent3 == 1;
        }

        public string Accent3 => TryGetAccent3(out var value) ? value : default;
        public bool TryGetAccent4(out string value)
        {
            if (_state_Accent4 == 0)
            {
                try
                {
                    // Same lazy read as the other slots; only the definition method and the field
                    // pair differ.
                    _value_Accent4 = ColorSchemeDefinition.Accent4(_element);
                    _state_Accent4 = _value_Accent4 == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_Accent4 = 2;
                }
                catch (Exception)
                {
                    _state_Accent4 = 2;
                }
            }
            value = _value_Accent4;
            return _state_Accent4 == 1;
        }

        public string Accent4 => TryGetAccent4(out var value) ? value : default;
        public bool TryGetAccent5(out string value)
        {
            if (_state_Accent5 == 0)
            {
                try
                {
                    _value_Accent5 = ColorSchemeDefinition.Accent5(_element);
                    _state_Accent5 = _value_Accent5 == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_Accent5 = 2;
                }
                catch (Exception)
                {
                    _state_Accent5 = 2;
                }
            }
            value = _value_Accent5;
            return _state_Accent5 == 1;
        }

        public string Accent5 => TryGetAccent5(out var value) ? value : default;
        public bool TryGetAccent6(out string value)
        {
            if (_state_Accent6 == 0)
            {
                try
                {
                    _value_Accent6 = ColorSchemeDefinition.Accent6(_element);
                    _state_Accent6 = _value_Accent6 == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_Accent6 = 2;
                }
                catch (Exception)
                {
                    _state_Accent6 = 2;
                }
            }
            value = _value_Accent6;
            return _state_Accent6 == 1;
        }

        public string Accent6 => TryGetAccent6(out var value) ? value : default;
        public bool TryGetHyperlink(out string value)
        {
            if (_state_Hyperlink == 0)
            {
                try
                {
                    // The hyperlink colors follow the same state rules as the theme colors above.
                    _value_Hyperlink = ColorSchemeDefinition.Hyperlink(_element);
                    _state_Hyperlink = _value_Hyperlink == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_Hyperlink = 2;
                }
                catch (Exception)
                {
                    _state_Hyperlink = 2;
                }
            }
            value = _value_Hyperlink;
            return _state_Hyperlink == 1;
        }

        public string Hyperlink => TryGetHyperlink(out var value) ? value : default;
        public bool TryGetFollowedHyperlink(out string value)
        {
            if (_state_FollowedHyperlink == 0)
            {
                try
                {
                    // The last slot; like the others, it is read at most once per instance.
                    _value_FollowedHyperlink = ColorSchemeDefinition.FollowedHyperlink(_element);
                    _state_FollowedHyperlink = _value_FollowedHyperlink == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_FollowedHyperlink = 2;
                }
                catch (Exception)
                {
                    _state_FollowedHyperlink = 2;
                }
            }
            value = _value_FollowedHyperlink;
            return _state_FollowedHyperlink == 1;
        }

        /// <summary>
        /// Null when FollowedHyperlink was unreadable or null; otherwise the string cached on the
        /// first call.
        /// </summary>
        public string FollowedHyperlink => TryGetFollowedHyperlink(out var value) ? value : default;
    }
}
