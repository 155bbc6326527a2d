/*
 * Wraps a PowerPoint TextStyles collection and exposes its title, body and default text styles as
 * CachedTextStyle wrappers. All three follow the same two stages. A TryGet method reads the raw
 * TextStyle once through TextStylesDefinition and records a 0/1/2 state. The property then builds
 * a wrapper from a successful read once and returns that same instance on every later call. The
 * three are independent, so a failure on one leaves the others readable, and nothing is read until
 * it is first asked for.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using Microsoft.Office.Interop.PowerPoint;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Interfaces;

    public sealed class CachedTextStyles : ICachedTextStyles
    {
        private readonly TextStyles _element;

        /// <summary>
        /// This is the read state for Title: 0 unread, 1 holds a TextStyle, 2 null or failed. The
        /// Body and Default pairs below use the same codes.
        /// </summary>
        private byte _state_Title;
        private TextStyle _value_Title;

        /// <summary>
        /// This flag guards the wrapper build separately from the raw read, so TryGetTitle can be
        /// called on its own without creating a wrapper.
        /// </summary>
        private bool _cacheBuilt_Title = false;
        private CachedTextStyle _cache_Title;
        private byte _state_Body;
        private TextStyle _value_Body;

        private bool _cacheBuilt_Body = false;
        private CachedTextStyle _cache_Body;
        private byte _state_Default;
        private TextStyle _value_Default;

        private bool _cacheBuilt_Default = false;
        private CachedTextStyle _cache_Default;

        public CachedTextStyles(TextStyles element)
        {
            _element = element;
        }

        public TextStyles Element => _element;

        /// <summary>
        /// The Title property uses this method, but it is also public for callers that need the raw
        /// interop TextStyle rather than the wrapper.
        /// </summary>
        public bool TryGetTitle(out TextStyle value)
        {
            if (_state_Title == 0)
            {
                try
                {
                    _value_Title = TextStylesDefinition.Title(_element);
                    _state_Title = _value_Title == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    // Any exception ends in state 2 and is not rethrown, so Title becomes null
                    // instead of failing.
                    _state_Title = 2;
                }
                catch (Exception)
                {
                    _state_Title = 2;
                }
            }
            value = _value_Title;
            return _state_Title == 1;
        }

        public ICachedTextStyle Title
        {
            get
            {
                if (!_cacheBuilt_Title)
                {
                    // The flag is marked built before the read, so when TryGetTitle fails the
                    // property returns null on every call without retrying.
                    _cacheBuilt_Title = true;
                    if (TryGetTitle(out var child_default) && child_default != null)
                    {
                        _cache_Title = new CachedTextStyle(child_default);
                    }
                }
                return _cache_Title;
            }
        }

        public bool TryGetBody(out TextStyle value)
        {
            if (_state_Body == 0)
            {
                try
                {
                    _value_Body = TextStylesDefinition.Body(_element);
                    _state_Body = _value_Body == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Body = 2;
                }
                catch (Exception)
                {
                    _state_Body = 2;
                }
            }
            value = _value_Body;
            return _state_Body == 1;
        }

        /// <summary>
        /// The property returns the same CachedTextStyle on each call, so the level caches built
        /// through it are shared by all callers.
        /// </summary>
        public ICachedTextStyle Body
        {
            get
            {
                if (!_cacheBuilt_Body)
                {
                    _cacheBuilt_Body = true;
                    if (TryGetBody(out var child_default) && child_default != null)
                    {
                        _cache_Body = new CachedTextStyle(child_default);
                    }
                }
                return _cache_Body;
            }
        }

        public bool TryGetDefault(out TextStyle value)
        {
            if (_state_Default == 0)
            {
                try
                {
                    _value_Default = TextStylesDefinition.Default(_element);
                    _state_Default = _value_Default == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Default = 2;
                }
                catch (Exception)
                {
                    _state_Default = 2;
                }
            }
            value = _value_Default;
            return _state_Default == 1;
        }

        /// <summary>
        /// This works the same way as Title and Body; a missing default style gives null, which
        /// callers must handle.
        /// </summary>
        public ICachedTextStyle Default
        {
            get
            {
                if (!_cacheBuilt_Default)
                {
                    _cacheBuilt_Default = true;
                    if (TryGetDefault(out var child_default) && child_default != null)
                    {
                        _cache_Default = new CachedTextStyle(child_default);
                    }
                }
                return _cache_Default;
            }
        }
    }
}
