/*
 * Wraps one ExtraColorEntry and lazily reads its Rgb string through ExtraColorDefinition once,
 * caching a non-null string as state 1 and a null result or any exception as state 2.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

using System;
using System.Runtime.InteropServices;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

public sealed class CachedExtraColor : ICachedExtraColor
{
    private readonly ExtraColorEntry _element;

            // Property cache for: Rgb: string — 1 = cached, 2 = missing or failed
            private byte _state_Rgb;
            private string _value_Rgb;

            public CachedExtraColor(ExtraColorEntry element)
            {
                _element = element;
            }

            public ExtraColorEntry Element => _element;

            /// <summary>
            /// The first call performs the read; later calls return the stored string and its found
            /// flag without reading again. For example, an exception yields false and null now and
            /// on every later call.
            /// </summary>
            public bool TryGetRgb(out string value)
            {
                if (_state_Rgb == 0)
                {
                    try
                    {
                        _value_Rgb = ExtraColorDefinition.Rgb(_element);
                        _state_Rgb = (byte)(_value_Rgb == null ? 2 : 1);
                    }
                    catch (COMException) { _state_Rgb = 2; }
                    catch (Exception) { _state_Rgb = 2; }
                }
                value = _value_Rgb;
                return _state_Rgb == 1;
            }

            /// <summary>
            /// Returns the cached string, or null when it was missing or the read failed.
            /// </summary>
            public string Rgb
            {
                get
                {
                    TryGetRgb(out var value);
                    return value;
                }
            }
}
