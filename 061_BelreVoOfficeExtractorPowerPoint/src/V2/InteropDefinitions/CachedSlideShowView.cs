/*
 * Wraps a slide show view COM object and reads its properties lazily through
 * SlideShowViewDefinition. Each property pairs a byte state with a nullable value. The first
 * TryGet call makes the lookup: a non-null result is Available, while a null result or a thrown
 * exception is Unavailable, and every later call returns the stored outcome. Because each value is
 * captured once, the wrapper holds a snapshot taken at each property's first read rather than live
 * view data.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using Office = Microsoft.Office.Core;
    using PowerPoint = Microsoft.Office.Interop.PowerPoint;

    /// <summary>
    /// Cached wrapper around a <see cref="PowerPoint.SlideShowView"/>.
    /// </summary>
    public sealed class CachedSlideShowView : ICachedSlideShowView
    {
        /// <summary>
        /// Original element this wrapper is caching.
        /// </summary>
        public Microsoft.Office.Interop.PowerPoint.SlideShowView Element => _element;

        ///<inheritdoc cref="SlideShowViewDefinition.State(Microsoft.Office.Interop.PowerPoint.SlideShowView)"/>
        public bool TryGetState(out Core.Schema.Enums.SlideShowState? value)
        {
            // State is read only once; if the view's state changes after this first read, the
            // cached value keeps the earlier one.
            if (_state_State == CacheState.Unknown)
            {
                try
                {
                    _value_State = SlideShowViewDefinition.State(_element);
                    _state_State = _value_State.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_State = CacheState.Unavailable; }
                catch (System.Exception) { _state_State = CacheState.Unavailable; }
            }
            value = _value_State;
            return _state_State == CacheState.Available;
        }

        public Core.Schema.Enums.SlideShowState? State { get { TryGetState(out var v); return v; } }

        ///<inheritdoc cref="SlideShowViewDefinition.CurrentShowPosition(Microsoft.Office.Interop.PowerPoint.SlideShowView)"/>
        public bool TryGetCurrentShowPosition(out int? value)
        {
            if (_state_CurrentShowPosition == CacheState.Unknown)
            {
                try
                {
                    // CurrentShowPosition and ActiveSlideId are cached at separate first reads.
                    // Reading one, then the other after the show has moved on, can therefore give
                    // values that belong to different slides.
                    _value_CurrentShowPosition = SlideShowViewDefinition.CurrentShowPosition(_element);
                    _state_CurrentShowPosition = _value_CurrentShowPosition.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_CurrentShowPosition = CacheState.Unavailable; }
                catch (System.Exception) { _state_CurrentShowPosition = CacheState.Unavailable; }
            }
            value = _value_CurrentShowPosition;
            return _state_CurrentShowPosition == CacheState.Available;
        }

        public int? CurrentShowPosition { get { TryGetCurrentShowPosition(out var v); return v; } }

        ///<inheritdoc cref="SlideShowViewDefinition.ActiveSlideId(Microsoft.Office.Interop.PowerPoint.SlideShowView)"/>
        public bool TryGetActiveSlideId(out int? value)
        {
            if (_state_ActiveSlideId == CacheState.Unknown)
            {
                try
                {
                    _value_ActiveSlideId = SlideShowViewDefinition.ActiveSlideId(_element);
                    _state_ActiveSlideId = _value_ActiveSlideId.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_ActiveSlideId = CacheState.Unavailable; }
                catch (System.Exception) { _state_ActiveSlideId = CacheState.Unavailable; }
            }
            value = _value_ActiveSlideId;
            return _state_ActiveSlideId == CacheState.Available;
        }

        public int? ActiveSlideId { get { TryGetActiveSlideId(out var v); return v; } }

        ///<inheritdoc cref="SlideShowViewDefinition.Zoom(Microsoft.Office.Interop.PowerPoint.SlideShowView)"/>
        public bool TryGetZoom(out int? value)
        {
            if (_state_Zoom == CacheState.Unknown)
            {
                try
                {
                    // A zoom of zero is non-null and is stored as Available; only null or an
                    // exception gives Unavailable.
                    _value_Zoom = SlideShowViewDefinition.Zoom(_element);
                    _state_Zoom = _value_Zoom.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Zoom = CacheState.Unavailable; }
                catch (System.Exception) { _state_Zoom = CacheState.Unavailable; }
            }
            value = _value_Zoom;
            return _state_Zoom == CacheState.Available;
        }

        public int? Zoom { get { TryGetZoom(out var v); return v; } }

        ///<inheritdoc cref="SlideShowViewDefinition.SlideShowName(Microsoft.Office.Interop.PowerPoint.SlideShowView)"/>
        public bool TryGetSlideShowName(out string value)
        {
            if (_state_SlideShowName == CacheState.Unknown)
            {
                try
                {
                    _value_SlideShowName = SlideShowViewDefinition.SlideShowName(_element);
                    // Any non-null name, whatever its content, marks the property Available.
                    _state_SlideShowName = _value_SlideShowName != null ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_SlideShowName = CacheState.Unavailable; }
                catch (System.Exception) { _state_SlideShowName = CacheState.Unavailable; }
            }
            value = _value_SlideShowName;
            return _state_SlideShowName == CacheState.Available;
        }

        public string SlideShowName { get { TryGetSlideShowName(out var v); return v; } }

        ///<inheritdoc cref="SlideShowViewDefinition.MediaControlsVisible(Microsoft.Office.Interop.PowerPoint.SlideShowView)"/>
        public bool TryGetMediaControlsVisible(out bool? value)
        {
            if (_state_MediaControlsVisible == CacheState.Unknown)
            {
                try
                {
                    // A false result is stored as Available just like true; only null or an
                    // exception marks it Unavailable.
                    _value_MediaControlsVisible = SlideShowViewDefinition.MediaControlsVisible(_element);
                    _state_MediaControlsVisible = _value_MediaControlsVisible.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_MediaControlsVisible = CacheState.Unavailable; }
                catch (System.Exception) { _state_MediaControlsVisible = CacheState.Unavailable; }
            }
            value = _value_MediaControlsVisible;
            return _state_MediaControlsVisible == CacheState.Available;
        }

        public bool? MediaControlsVisible { get { TryGetMediaControlsVisible(out var v); return v; } }


        /// <summary>
        /// View object taken from the constructor without a null check; each TryGet method reads
        /// from it.
        /// </summary>
        private readonly PowerPoint.SlideShowView _element;

        private byte _state_State;
        private Core.Schema.Enums.SlideShowState? _value_State;
        private byte _state_CurrentShowPosition;
        private int? _value_CurrentShowPosition;
        private byte _state_ActiveSlideId;
        private int? _value_ActiveSlideId;
        private byte _state_Zoom;
        private int? _value_Zoom;
        private byte _state_SlideShowName;
        private string _value_SlideShowName;
        private byte _state_MediaControlsVisible;
        private bool? _value_MediaControlsVisible;
        /// <summary>
        /// Stores the view only; nothing is read from COM at construction, so the snapshot times
        /// are set by the first property reads.
        /// </summary>
        public CachedSlideShowView(PowerPoint.SlideShowView element)
        {
            _element = element;
        }
    }
}
