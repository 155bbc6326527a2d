/*
 * Wraps a PowerPoint TextStyleLevel, optionally tagged with the level number it was fetched under,
 * and exposes its paragraph format and font as cached wrappers. Each child goes through two
 * stages. A TryGet method reads the raw interop object once through TextStyleLevelDefinition,
 * using the same 0/1/2 state byte as the other cached types. The property then builds the
 * CachedParagraphFormat or CachedFont wrapper from that object once and returns the same instance
 * on every later call.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using Microsoft.Office.Interop.PowerPoint;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Interfaces;

    public sealed class CachedTextStyleLevel : ICachedTextStyleLevel
    {
        private readonly TextStyleLevel _element;

        /// <summary>
        /// This field is context only. It holds the 1-based index passed in by
        /// CachedTextStyle.TryGetLevels, or null when the level is built elsewhere, and it is never
        /// used to read from the element.
        /// </summary>
        private readonly int? _ctx_level;

        private byte _state_ParagraphFormat;
        private ParagraphFormat _value_ParagraphFormat;

        /// <summary>
        /// This flag is kept apart from the state byte so that the wrapper is built once even when
        /// the raw read failed; in that case the property keeps returning null.
        /// </summary>
        private bool _cacheBuilt_ParagraphFormat = false;
        private CachedParagraphFormat _cache_ParagraphFormat;
        private byte _state_Font;
        private Font _value_Font;

        private bool _cacheBuilt_Font = false;
        private CachedFont _cache_Font;

        public CachedTextStyleLevel(TextStyleLevel element, int? level = null)
        {
            _element = element;
            _ctx_level = level;
        }

        public TextStyleLevel Element => _element;

        public int? Level => _ctx_level;

        public bool TryGetParagraphFormat(out ParagraphFormat value)
        {
            if (_state_ParagraphFormat == 0)
            {
                try
                {
                    _value_ParagraphFormat = TextStyleLevelDefinition.ParagraphFormat(_element);
                    _state_ParagraphFormat = _value_ParagraphFormat == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_ParagraphFormat = 2;
                }
                catch (Exception)
                {
                    _state_ParagraphFormat = 2;
                }
            }
            value = _value_ParagraphFormat;
            return _state_ParagraphFormat == 1;
        }

        public ICachedParagraphFormat ParagraphFormat
        {
            get
            {
                if (!_cacheBuilt_ParagraphFormat)
                {
                    // The flag is set before the read, so a failed read is not retried on later
                    // calls and the property returns null each time.
                    _cacheBuilt_ParagraphFormat = true;
                    // A wrapper is made only from an object that was read successfully.
                    if (TryGetParagraphFormat(out var child_default) && child_default != null)
                    {
                        _cache_ParagraphFormat = new CachedParagraphFormat(child_default);
                    }
                }
                return _cache_ParagraphFormat;
            }
        }

        public bool TryGetFont(out Font value)
        {
            if (_state_Font == 0)
            {
                try
                {
                    _value_Font = TextStyleLevelDefinition.Font(_element);
                    _state_Font = _value_Font == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Font = 2;
                }
                catch (Exception)
                {
                    _state_Font = 2;
                }
            }
            value = _value_Font;
            return _state_Font == 1;
        }

        /// <summary>
        /// This follows the same pattern as ParagraphFormat: callers get one shared CachedFont per
        /// level, or null when the font could not be read.
        /// </summary>
        public ICachedFont Font
        {
            get
            {
                if (!_cacheBuilt_Font)
                {
                    _cacheBuilt_Font = true;
                    if (TryGetFont(out var child_default) && child_default != null)
                    {
                        _cache_Font = new CachedFont(child_default);
                    }
                }
                return _cache_Font;
            }
        }
    }
}
