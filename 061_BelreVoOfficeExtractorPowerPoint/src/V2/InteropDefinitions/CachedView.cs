/*
 * Wraps a PowerPoint View and caches four of its values: the view type, the active slide id, the
 * zoom, and the active slide itself wrapped as a CachedSlide. Each value is read once through
 * ViewDefinition with a byte state (0 unread, 1 value present, 2 null or failed), and exceptions
 * from the read are swallowed into state 2. Because nothing is read again, all four values are
 * snapshots taken at first access. If the shown slide changes later, ActiveSlideId and ActiveSlide
 * still report the earlier one, and the two can come from different moments if they are first read
 * at different times.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using Microsoft.Office.Interop.PowerPoint;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Interfaces;

    public sealed class CachedView : ICachedView
    {
        private readonly View _element;

        private byte _state_Type;
        private ViewType? _value_Type;

        private byte _state_ActiveSlideId;
        /// <summary>
        /// The active slide id is read independently of ActiveSlide, and nothing here checks that
        /// this id matches the cached slide.
        /// </summary>
        private int? _value_ActiveSlideId;

        private byte _state_Zoom;
        /// <summary>
        /// Zoom is kept as a nullable int, and a helper returning null is treated the same as a
        /// failed read.
        /// </summary>
        private int? _value_Zoom;
        private byte _state_ActiveSlide;
        private Slide _value_ActiveSlide;

        private bool _cacheBuilt_ActiveSlide = false;
        private CachedSlide _cache_ActiveSlide;

        public CachedView(View element)
        {
            _element = element;
        }

        public View Element => _element;

        public bool TryGetType(out ViewType? value)
        {
            if (_state_Type == 0)
            {
                try
                {
                    _value_Type = ViewDefinition.Type(_element);
                    _state_Type = _value_Type == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    // A COM failure while reading the view type is cached as state 2, so Type
                    // stays null for the life of this wrapper.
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

        public ViewType? Type
        {
            get
            {
                TryGetType(out var v);
                return v;
            }
        }

        public bool TryGetActiveSlideId(out int? value)
        {
            if (_state_ActiveSlideId == 0)
            {
                try
                {
                    _value_ActiveSlideId = ViewDefinition.ActiveSlideId(_element);
                    _state_ActiveSlideId = _value_ActiveSlideId == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_ActiveSlideId = 2;
                }
                catch (Exception)
                {
                    _state_ActiveSlideId = 2;
                }
            }
            value = _value_ActiveSlideId;
            return _state_ActiveSlideId == 1;
        }

        public int? ActiveSlideId
        {
            get
            {
                TryGetActiveSlideId(out var v);
                return v;
            }
        }

        public bool TryGetZoom(out int? value)
        {
            if (_state_Zoom == 0)
            {
                try
                {
                    _value_Zoom = ViewDefinition.Zoom(_element);
                    _state_Zoom = _value_Zoom == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Zoom = 2;
                }
                catch (Exception)
                {
                    _state_Zoom = 2;
                }
            }
            value = _value_Zoom;
            return _state_Zoom == 1;
        }

        public int? Zoom
        {
            get
            {
                TryGetZoom(out var v);
                return v;
            }
        }

        /// <summary>
        /// This method gives the raw interop Slide, and the ActiveSlide property wraps this same
        /// object.
        /// </summary>
        public bool TryGetActiveSlide(out Slide value)
        {
            if (_state_ActiveSlide == 0)
            {
                try
                {
                    _value_ActiveSlide = ViewDefinition.ActiveSlide(_element);
                    _state_ActiveSlide = _value_ActiveSlide == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_ActiveSlide = 2;
                }
                catch (Exception)
                {
                    _state_ActiveSlide = 2;
                }
            }
            value = _value_ActiveSlide;
            return _state_ActiveSlide == 1;
        }

        public ICachedSlide ActiveSlide
        {
            get
            {
                if (!_cacheBuilt_ActiveSlide)
                {
                    // The flag is set before the read, so a view with no active slide, or a failed
                    // read, is queried only once and returns null afterwards.
                    _cacheBuilt_ActiveSlide = true;
                    if (TryGetActiveSlide(out var child_default) && child_default != null)
                    {
                        // The wrapper is created once and reused, so repeated ActiveSlide calls
                        // return the same CachedSlide and share whatever it caches.
                        _cache_ActiveSlide = new CachedSlide(child_default);
                    }
                }
                return _cache_ActiveSlide;
            }
        }
    }
}
