/*
 * Gives one cached view over a color format that may come from either the PowerPoint interop
 * ColorFormat or the Office core ColorFormat. Each constructor fills one of the two element
 * fields. Every reader checks the PowerPoint field first, then the Office one, and calls the
 * matching ColorFormatDefinition overload. RGB, type, theme color index, brightness and
 * tint-and-shade are each read at most once and cached with a byte state, with failures swallowed
 * and remembered. A wrapper built from a null element ends with every attribute unavailable.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Entities;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using System;
using System.Runtime.InteropServices;
using PptInterop = Microsoft.Office.Interop.PowerPoint;
using msoCore = Microsoft.Office.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedColorFormat : ICachedColorFormat
    {
        /// <summary>
        /// Set only by the PowerPoint constructor; when non-null, it takes priority in every
        /// reader.
        /// </summary>
        private readonly PptInterop.ColorFormat _element_0;
        /// <summary>
        /// Set only by the Office core constructor; it is read only when _element_0 is null.
        /// </summary>
        private readonly msoCore.ColorFormat _element_1;

        /// <summary>
        /// Leaves _element_1 null, so all reads go to the PowerPoint overloads.
        /// </summary>
        public CachedColorFormat(PptInterop.ColorFormat e0)
        {
            _element_0 = e0;
        }

        /// <summary>
        /// Leaves _element_0 null, so all reads fall through to the Office core overloads.
        /// </summary>
        public CachedColorFormat(msoCore.ColorFormat e0)
        {
            _element_1 = e0;
        }

        /// <summary>
        /// 0 means unread, 1 a stored value, and 2 a null result, a caught exception, or no element
        /// at all.
        /// </summary>
        private byte _state_Rgb;
        private string _value_Rgb;
        /// <summary>
        /// Example: for a wrapper built from an Office core format, the first call skips the null
        /// _element_0 and reads through ColorFormatDefinition.Rgb(_element_1). It stores the string
        /// and returns true if the string is non-null; later calls reuse it.
        /// </summary>
        public bool TryGetRgb(out string value)
        {
            if (_state_Rgb == 0)
            {
                try
                {
                    // The branch chooses the overload by static type; the two interop ColorFormat
                    // types are distinct, so each needs its own reader call.
                    if (_element_0 != null)
                    {
                        _value_Rgb = ColorFormatDefinition.Rgb(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_Rgb = ColorFormatDefinition.Rgb(_element_1);
                    }
                    else
                    {
                        // With neither element set there is nothing to read, so the value stays
                        // null and the state becomes 2 below, the same as a failed read.
                        _value_Rgb = default(string);
                    }

                    // The result is a string, so availability is a null check; an empty string
                    // still counts as a value.
                    _state_Rgb = _value_Rgb != null ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    // Any exception from either overload is treated the same way and cached as
                    // state 2, so the failing read is not repeated.
                    _state_Rgb = 2;
                }
                catch (Exception)
                {
                    _state_Rgb = 2;
                }
            }
            
            value = _value_Rgb;
            return _state_Rgb == 1;
        }

        public string Rgb
        {
            get
            {
                string value;
                TryGetRgb(out value);
                return value;
            }
        }

        private byte _state_Type;
        private ColorFormatType? _value_Type;
        /// <summary>
        /// Same dispatch and caching for the color type; HasValue decides the state because the
        /// result is a nullable enum.
        /// </summary>
        public bool TryGetType(out ColorFormatType? value)
        {
            if (_state_Type == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_Type = ColorFormatDefinition.Type(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_Type = ColorFormatDefinition.Type(_element_1);
                    }
                    else
                    {
                        _value_Type = default(ColorFormatType?);
                    }

                    _state_Type = _value_Type.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_Type = 2;
                }
                catch (Exception)
                {
                    _state_Type = 2;
                }
            }
            
            value = _value_Type;
            return _state_Type == 1;
        }

        public ColorFormatType? Type
        {
            get
            {
                ColorFormatType? value;
                TryGetType(out value);
                return value;
            }
        }

        private byte _state_ThemeColorIndex;
        private ColorThemeIndex? _value_ThemeColorIndex;
        /// <summary>
        /// The theme color index uses the same order of element checks; a null result gets state 2
        /// and false.
        /// </summary>
        public bool TryGetThemeColorIndex(out ColorThemeIndex? value)
        {
            if (_state_ThemeColorIndex == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_ThemeColorIndex = ColorFormatDefinition.ThemeColorIndex(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_ThemeColorIndex = ColorFormatDefinition.ThemeColorIndex(_element_1);
                    }
                    else
                    {
                        _value_ThemeColorIndex = default(ColorThemeIndex?);
                    }

                    _state_ThemeColorIndex = _value_ThemeColorIndex.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_ThemeColorIndex = 2;
                }
                catch (Exception)
                {
                    _state_ThemeColorIndex = 2;
                }
            }
            
            value = _value_ThemeColorIndex;
            return _state_ThemeColorIndex == 1;
        }

        public ColorThemeIndex? ThemeColorIndex
        {
            get
            {
                ColorThemeIndex? value;
                TryGetThemeColorIndex(out value);
                return value;
            }
        }

        private byte _state_Brightness;
        private float? _value_Brightness;
        /// <summary>
        /// Brightness is cached as a nullable float; a stored 0 has a value and returns true, and
        /// only null or a failure returns false.
        /// </summary>
        public bool TryGetBrightness(out float? value)
        {
            if (_state_Brightness == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_Brightness = ColorFormatDefinition.Brightness(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_Brightness = ColorFormatDefinition.Brightness(_element_1);
                    }
                    else
                    {
                        _value_Brightness = default(float?);
                    }

                    _state_Brightness = _value_Brightness.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_Brightness = 2;
                }
                catch (Exception)
                {
                    _state_Brightness = 2;
                }
            }
            
            value = _value_Brightness;
            return _state_Brightness == 1;
        }

        public float? Brightness
        {
            get
            {
                float? value;
                TryGetBrightness(out value);
                return value;
            }
        }

        private byte _state_TintAndShade;
        private float? _value_TintAndShade;
        /// <summary>
        /// Tint and shade use the same pattern and are read independently of Brightness, so one may
        /// succeed while the other fails.
        /// </summary>
        public bool TryGetTintAndShade(out float? value)
        {
            if (_state_TintAndShade == 0)
            {
                try
                {
                    if (_element_0 != null)
                    {
                        _value_TintAndShade = ColorFormatDefinition.TintAndShade(_element_0);
                    }
                    else if (_element_1 != null)
                    {
                        _value_TintAndShade = ColorFormatDefinition.TintAndShade(_element_1);
                    }
                    else
                    {
                        _value_TintAndShade = default(float?);
                    }

                    _state_TintAndShade = _value_TintAndShade.HasValue ? (byte)1 : (byte)2;
                }
                catch (COMException)
                {
                    _state_TintAndShade = 2;
                }
                catch (Exception)
                {
                    _state_TintAndShade = 2;
                }
            }
            
            value = _value_TintAndShade;
            return _state_TintAndShade == 1;
        }

        /// <summary>
        /// Returns the cached value or null, without showing which element it came from.
        /// </summary>
        public float? TintAndShade
        {
            get
            {
                float? value;
                TryGetTintAndShade(out value);
                return value;
            }
        }
    }
}
