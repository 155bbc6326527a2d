/*
 * Wraps one slide show window object and reads each of its properties at most once, on first
 * request, through SlideShowWindowDefinition, keeping the outcome in a pair of fields per
 * property. Each TryGet method runs the same small state machine, and the matching property calls
 * it and drops the success flag. View goes one step further and wraps the fetched view in a
 * CachedSlideShowView, built once and then reused. Nothing ever resets the state fields, so a
 * value read once stays fixed for the wrapper's lifetime even if the window later changes.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.InteropDefinitions;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedSlideShowWindow : ICachedSlideShowWindow
    {
        /// <summary>
        /// The window object every read goes through; set once in the constructor and never
        /// replaced.
        /// </summary>
        private readonly SlideShowWindow _element;

        /// <summary>
        /// Read state for Active: 0 means not yet read, 1 means a value was read, and 2 means the
        /// read returned null or threw. The same three codes drive every _state_ field below.
        /// </summary>
        private byte _state_Active;
        /// <summary>
        /// Holds the read result; stays null when the state is 2.
        /// </summary>
        private bool? _value_Active;

        private byte _state_IsFullScreen;
        private bool? _value_IsFullScreen;

        private byte _state_Width;
        private float? _value_Width;

        private byte _state_Height;
        private float? _value_Height;

        private byte _state_Top;
        private float? _value_Top;

        private byte _state_Left;
        private float? _value_Left;

        private byte _state_View;
        private SlideShowView _value_View;

        /// <summary>
        /// Set before the view wrapper is built, so the build is tried only once even when it
        /// yields null.
        /// </summary>
        private bool _cacheBuilt_View;
        private CachedSlideShowView _cache_View;

        public CachedSlideShowWindow(SlideShowWindow element)
        {
            _element = element;
        }

        public SlideShowWindow Element
        {
            get { return _element; }
        }

        /// <summary>
        /// Returns true only for state 1; after a null or failed read it reports false with a null
        /// out value, so callers can tell "absent" from a real false.
        /// </summary>
        public bool TryGetActive(out bool? value)
        {
            // Only the first call reaches the interop object; later calls, including those after a
            // failure, return the stored outcome without retrying.
            if (_state_Active == 0)
            {
                try
                {
                    _value_Active = SlideShowWindowDefinition.Active(_element);
                    // A null result counts as a failure and is recorded as state 2.
                    _state_Active = _value_Active.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Active = 2; }
                catch (Exception) { _state_Active = 2; }
            }
            value = _value_Active;
            return _state_Active == 1;
        }

        public bool? Active
        {
            // Property form of TryGetActive: the success flag is dropped, so an unreadable value
            // comes back as null.
            get { TryGetActive(out var __value); return __value; }
        }

        public bool TryGetIsFullScreen(out bool? value)
        {
            if (_state_IsFullScreen == 0)
            {
                try
                {
                    _value_IsFullScreen = SlideShowWindowDefinition.IsFullScreen(_element);
                    _state_IsFullScreen = _value_IsFullScreen.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_IsFullScreen = 2; }
                catch (Exception) { _state_IsFullScreen = 2; }
            }
            value = _value_IsFullScreen;
            return _state_IsFullScreen == 1;
        }

        public bool? IsFullScreen
        {
            get { TryGetIsFullScreen(out var __value); return __value; }
        }

        /// <summary>
        /// Same pattern as TryGetActive, for a float width; e.g. a first read of 720 gives state 1,
        /// and later calls return 720 without touching the window again.
        /// </summary>
        public bool TryGetWidth(out float? value)
        {
            if (_state_Width == 0)
            {
                try
                {
                    _value_Width = SlideShowWindowDefinition.Width(_element);
                    _state_Width = _value_Width.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Width = 2; }
                catch (Exception) { _state_Width = 2; }
            }
            value = _value_Width;
            return _state_Width == 1;
        }

        public float? Width
        {
            get { TryGetWidth(out var __value); return __value; }
        }

        public bool TryGetHeight(out float? value)
        {
            if (_state_Height == 0)
            {
                try
                {
                    _value_Height = SlideShowWindowDefinition.Height(_element);
                    _state_Height = _value_Height.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Height = 2; }
                catch (Exception) { _state_Height = 2; }
            }
            value = _value_Height;
            return _state_Height == 1;
        }

        public float? Height
        {
            get { TryGetHeight(out var __value); return __value; }
        }

        public bool TryGetTop(out float? value)
        {
            if (_state_Top == 0)
            {
                try
                {
                    _value_Top = SlideShowWindowDefinition.Top(_element);
                    _state_Top = _value_Top.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Top = 2; }
                catch (Exception) { _state_Top = 2; }
            }
            value = _value_Top;
            return _state_Top == 1;
        }

        public float? Top
        {
            get { TryGetTop(out var __value); return __value; }
        }

        public bool TryGetLeft(out float? value)
        {
            if (_state_Left == 0)
            {
                try
                {
                    _value_Left = SlideShowWindowDefinition.Left(_element);
                    _state_Left = _value_Left.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Left = 2; }
                catch (Exception) { _state_Left = 2; }
            }
            value = _value_Left;
            return _state_Left == 1;
        }

        public float? Left
        {
            get { TryGetLeft(out var __value); return __value; }
        }

        /// <summary>
        /// Reference-typed variant: success is judged by a non-null object instead of HasValue.
        /// </summary>
        public bool TryGetView(out SlideShowView value)
        {
            if (_state_View == 0)
            {
                try
                {
                    _value_View = SlideShowWindowDefinition.View(_element);
                    _state_View = (_value_View != null) ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_View = 2; }
                catch (Exception) { _state_View = 2; }
            }
            value = _value_View;
            return _state_View == 1;
        }

        /// <summary>
        /// Returns the same CachedSlideShowView on every call, or null if the view could not be
        /// read; the wrapper is created only on the first call.
        /// </summary>
        public ICachedSlideShowView View
        {
            get
            {
                if (!_cacheBuilt_View)
                {
                    // The flag is raised before TryGetView, so a failed or null read is not
                    // retried on later calls.
                    _cacheBuilt_View = true;
                    if (TryGetView(out var __value) && __value != null)
                    {
                        _cache_View = new CachedSlideShowView(__value);
                    }
                }
                return _cache_View;
            }
        }
    }
}
