/*
 * Wraps one table background and exposes its fill, picture, reflection and shadow as cached
 * wrappers, each read once through TableBackgroundDefinition and built once on first access. Each
 * nested object follows the same two steps: a TryGet method records 0 for unread, 1 for present,
 * or 2 for null or failed, and a property turns a successful read into a CachedFillFormat,
 * CachedPictureFormat, CachedReflectionFormat or CachedShadowFormat. The aliases pin FillFormat,
 * PictureFormat and ShadowFormat to the PowerPoint interop types rather than the same-named types
 * in the also-imported Microsoft.Office.Core. Neither state nor built wrappers are ever cleared,
 * so each property returns the same object, or null, for the wrapper's lifetime.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.InteropDefinitions;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using FillFormat = Microsoft.Office.Interop.PowerPoint.FillFormat;
using PictureFormat = Microsoft.Office.Interop.PowerPoint.PictureFormat;
using ShadowFormat = Microsoft.Office.Interop.PowerPoint.ShadowFormat;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedTableBackground : ICachedTableBackground
    {
        /// <summary>
        /// The background object every read goes through; fixed at construction.
        /// </summary>
        private readonly TableBackground _element;

        /// <summary>
        /// State of the Fill read; all four _state_ fields share the codes 0 unread, 1 present, 2
        /// null or failed.
        /// </summary>
        private byte _state_Fill;
        private FillFormat _value_Fill;

        /// <summary>
        /// Set on the first Fill access, before reading, so the wrapper is attempted only once.
        /// </summary>
        private bool _cacheBuilt_Fill;
        private CachedFillFormat _cache_Fill;

        private byte _state_Picture;
        private PictureFormat _value_Picture;

        private bool _cacheBuilt_Picture;
        private CachedPictureFormat _cache_Picture;

        private byte _state_Reflection;
        private ReflectionFormat _value_Reflection;

        private bool _cacheBuilt_Reflection;
        private CachedReflectionFormat _cache_Reflection;

        private byte _state_Shadow;
        private ShadowFormat _value_Shadow;

        private bool _cacheBuilt_Shadow;
        private CachedShadowFormat _cache_Shadow;

        public CachedTableBackground(TableBackground element)
        {
            _element = element;
        }

        public TableBackground Element
        {
            get { return _element; }
        }

        /// <summary>
        /// Only the first call touches the background; a null or thrown read leaves state 2, and
        /// later calls return false with a null value.
        /// </summary>
        public bool TryGetFill(out FillFormat value)
        {
            if (_state_Fill == 0)
            {
                try
                {
                    _value_Fill = TableBackgroundDefinition.Fill(_element);
                    _state_Fill = (_value_Fill != null) ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Fill = 2; }
                catch (Exception) { _state_Fill = 2; }
            }
            value = _value_Fill;
            return _state_Fill == 1;
        }

        /// <summary>
        /// Returns the same CachedFillFormat on every call, or null if the fill could not be read.
        /// </summary>
        public ICachedFillFormat Fill
        {
            get
            {
                if (!_cacheBuilt_Fill)
                {
                    _cacheBuilt_Fill = true;
                    if (TryGetFill(out var __value) && __value != null)
                    {
                        _cache_Fill = new CachedFillFormat(__value);
                    }
                }
                return _cache_Fill;
            }
        }

        /// <summary>
        /// Same once-only read as TryGetFill, for the picture format.
        /// </summary>
        public bool TryGetPicture(out PictureFormat value)
        {
            if (_state_Picture == 0)
            {
                try
                {
                    _value_Picture = TableBackgroundDefinition.Picture(_element);
                    _state_Picture = (_value_Picture != null) ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Picture = 2; }
                catch (Exception) { _state_Picture = 2; }
            }
            value = _value_Picture;
            return _state_Picture == 1;
        }

        public ICachedPictureFormat Picture
        {
            get
            {
                if (!_cacheBuilt_Picture)
                {
                    _cacheBuilt_Picture = true;
                    if (TryGetPicture(out var __value) && __value != null)
                    {
                        _cache_Picture = new CachedPictureFormat(__value);
                    }
                }
                return _cache_Picture;
            }
        }

        /// <summary>
        /// Same once-only read, for the reflection format; a null result is stored as a failure.
        /// </summary>
        public bool TryGetReflection(out ReflectionFormat value)
        {
            if (_state_Reflection == 0)
            {
                try
                {
                    _value_Reflection = TableBackgroundDefinition.Reflection(_element);
                    _state_Reflection = (_value_Reflection != null) ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Reflection = 2; }
                catch (Exception) { _state_Reflection = 2; }
            }
            value = _value_Reflection;
            return _state_Reflection == 1;
        }

        public ICachedReflectionFormat Reflection
        {
            get
            {
                if (!_cacheBuilt_Reflection)
                {
                    // As with Fill, the flag is set first, so a failed reflection read does not
                    // trigger another attempt.
                    _cacheBuilt_Reflection = true;
                    if (TryGetReflection(out var __value) && __value != null)
                    {
                        _cache_Reflection = new CachedReflectionFormat(__value);
                    }
                }
                return _cache_Reflection;
            }
        }

        public bool TryGetShadow(out ShadowFormat value)
        {
            if (_state_Shadow == 0)
            {
                try
                {
                    _value_Shadow = TableBackgroundDefinition.Shadow(_element);
                    _state_Shadow = (_value_Shadow != null) ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Shadow = 2; }
                catch (Exception) { _state_Shadow = 2; }
            }
            value = _value_Shadow;
            return _state_Shadow == 1;
        }

        /// <summary>
        /// Same one-time wrapping, producing a CachedShadowFormat or null.
        /// </summary>
        public ICachedShadowFormat Shadow
        {
            get
            {
                if (!_cacheBuilt_Shadow)
                {
                    _cacheBuilt_Shadow = true;
                    if (TryGetShadow(out var __value) && __value != null)
                    {
                        _cache_Shadow = new CachedShadowFormat(__value);
                    }
                }
                return _cache_Shadow;
            }
        }
    }
}
