/*
 * Wraps a PowerPoint slide show settings COM object and reads each setting lazily through
 * SlideShowSettingsDefinition. Every setting pairs a byte state field with a nullable value. Its
 * TryGet method makes the lookup on the first call and records Available for a non-null result, or
 * Unavailable for null or any thrown exception; later calls reuse that outcome. Each plain
 * property calls its TryGet method and returns only the value. No wrapper objects or collections
 * are built, and nothing is read at construction.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using Office = Microsoft.Office.Core;
    using PowerPoint = Microsoft.Office.Interop.PowerPoint;

    /// <summary>
    /// Cached wrapper around a <see cref="PowerPoint.SlideShowSettings"/>.
    /// </summary>
    public sealed class CachedSlideShowSettings : ICachedSlideShowSettings
    {
        /// <summary>
        /// Original element this wrapper is caching.
        /// </summary>
        public Microsoft.Office.Interop.PowerPoint.SlideShowSettings Element => _element;

        ///<inheritdoc cref="SlideShowSettingsDefinition.ShowType(Microsoft.Office.Interop.PowerPoint.SlideShowSettings)"/>
        public bool TryGetShowType(out Core.Schema.Enums.SlideShowType? value)
        {
            // The setting is read from COM only while the state is still Unknown. After the first
            // attempt the stored value and flag are returned, so later edits to the live settings
            // are not seen through this wrapper.
            if (_state_ShowType == CacheState.Unknown)
            {
                try
                {
                    // If the call throws, the assignment is skipped and the value stays null,
                    // which is what TryGetShowType then reports alongside false.
                    _value_ShowType = SlideShowSettingsDefinition.ShowType(_element);
                    _state_ShowType = _value_ShowType.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_ShowType = CacheState.Unavailable; }
                catch (System.Exception) { _state_ShowType = CacheState.Unavailable; }
            }
            value = _value_ShowType;
            return _state_ShowType == CacheState.Available;
        }

        /// <summary>
        /// Null here means the read threw or produced no value; call TryGetShowType when the
        /// success flag is needed too.
        /// </summary>
        public Core.Schema.Enums.SlideShowType? ShowType { get { TryGetShowType(out var v); return v; } }

        ///<inheritdoc cref="SlideShowSettingsDefinition.ShowWithAnimation(Microsoft.Office.Interop.PowerPoint.SlideShowSettings)"/>
        public bool TryGetShowWithAnimation(out bool? value)
        {
            if (_state_ShowWithAnimation == CacheState.Unknown)
            {
                try
                {
                    // For boolean settings a false result is still stored as Available; only null
                    // or an exception gives Unavailable.
                    _value_ShowWithAnimation = SlideShowSettingsDefinition.ShowWithAnimation(_element);
                    _state_ShowWithAnimation = _value_ShowWithAnimation.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_ShowWithAnimation = CacheState.Unavailable; }
                catch (System.Exception) { _state_ShowWithAnimation = CacheState.Unavailable; }
            }
            value = _value_ShowWithAnimation;
            return _state_ShowWithAnimation == CacheState.Available;
        }

        public bool? ShowWithAnimation { get { TryGetShowWithAnimation(out var v); return v; } }

        ///<inheritdoc cref="SlideShowSettingsDefinition.ShowWithNarration(Microsoft.Office.Interop.PowerPoint.SlideShowSettings)"/>
        public bool TryGetShowWithNarration(out bool? value)
        {
            if (_state_ShowWithNarration == CacheState.Unknown)
            {
                try
                {
                    _value_ShowWithNarration = SlideShowSettingsDefinition.ShowWithNarration(_element);
                    _state_ShowWithNarration = _value_ShowWithNarration.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_ShowWithNarration = CacheState.Unavailable; }
                catch (System.Exception) { _state_ShowWithNarration = CacheState.Unavailable; }
            }
            value = _value_ShowWithNarration;
            return _state_ShowWithNarration == CacheState.Available;
        }

        public bool? ShowWithNarration { get { TryGetShowWithNarration(out var v); return v; } }

        ///<inheritdoc cref="SlideShowSettingsDefinition.LoopUntilStopped(Microsoft.Office.Interop.PowerPoint.SlideShowSettings)"/>
        public bool TryGetLoopUntilStopped(out bool? value)
        {
            if (_state_LoopUntilStopped == CacheState.Unknown)
            {
                try
                {
                    _value_LoopUntilStopped = SlideShowSettingsDefinition.LoopUntilStopped(_element);
                    _state_LoopUntilStopped = _value_LoopUntilStopped.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_LoopUntilStopped = CacheState.Unavailable; }
                catch (System.Exception) { _state_LoopUntilStopped = CacheState.Unavailable; }
            }
            value = _value_LoopUntilStopped;
            return _state_LoopUntilStopped == CacheState.Available;
        }

        public bool? LoopUntilStopped { get { TryGetLoopUntilStopped(out var v); return v; } }

        ///<inheritdoc cref="SlideShowSettingsDefinition.StartingSlide(Microsoft.Office.Interop.PowerPoint.SlideShowSettings)"/>
        public bool TryGetStartingSlide(out int? value)
        {
            if (_state_StartingSlide == CacheState.Unknown)
            {
                try
                {
                    // The starting and ending slides are cached independently at their own first
                    // reads, and nothing here compares them, so StartingSlide greater than
                    // EndingSlide passes through unchanged.
                    _value_StartingSlide = SlideShowSettingsDefinition.StartingSlide(_element);
                    _state_StartingSlide = _value_StartingSlide.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_StartingSlide = CacheState.Unavailable; }
                catch (System.Exception) { _state_StartingSlide = CacheState.Unavailable; }
            }
            value = _value_StartingSlide;
            return _state_StartingSlide == CacheState.Available;
        }

        public int? StartingSlide { get { TryGetStartingSlide(out var v); return v; } }

        ///<inheritdoc cref="SlideShowSettingsDefinition.EndingSlide(Microsoft.Office.Interop.PowerPoint.SlideShowSettings)"/>
        public bool TryGetEndingSlide(out int? value)
        {
            if (_state_EndingSlide == CacheState.Unknown)
            {
                try
                {
                    // Any non-null number, including zero or a negative one, is stored as
                    // Available; range checks are left to callers.
                    _value_EndingSlide = SlideShowSettingsDefinition.EndingSlide(_element);
                    _state_EndingSlide = _value_EndingSlide.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_EndingSlide = CacheState.Unavailable; }
                catch (System.Exception) { _state_EndingSlide = CacheState.Unavailable; }
            }
            value = _value_EndingSlide;
            return _state_EndingSlide == CacheState.Available;
        }

        public int? EndingSlide { get { TryGetEndingSlide(out var v); return v; } }

        ///<inheritdoc cref="SlideShowSettingsDefinition.AdvanceMode(Microsoft.Office.Interop.PowerPoint.SlideShowSettings)"/>
        public bool TryGetAdvanceMode(out Core.Schema.Enums.SlideShowAdvanceMode? value)
        {
            if (_state_AdvanceMode == CacheState.Unknown)
            {
                try
                {
                    _value_AdvanceMode = SlideShowSettingsDefinition.AdvanceMode(_element);
                    _state_AdvanceMode = _value_AdvanceMode.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_AdvanceMode = CacheState.Unavailable; }
                catch (System.Exception) { _state_AdvanceMode = CacheState.Unavailable; }
            }
            value = _value_AdvanceMode;
            return _state_AdvanceMode == CacheState.Available;
        }

        public Core.Schema.Enums.SlideShowAdvanceMode? AdvanceMode { get { TryGetAdvanceMode(out var v); return v; } }

        ///<inheritdoc cref="SlideShowSettingsDefinition.RangeType(Microsoft.Office.Interop.PowerPoint.SlideShowSettings)"/>
        public bool TryGetRangeType(out Core.Schema.Enums.SlideShowRangeType? value)
        {
            if (_state_RangeType == CacheState.Unknown)
            {
                try
                {
                    // RangeType is cached separately from StartingSlide and EndingSlide, so the
                    // three may reflect different moments if the settings change between their
                    // first reads.
                    _value_RangeType = SlideShowSettingsDefinition.RangeType(_element);
                    _state_RangeType = _value_RangeType.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_RangeType = CacheState.Unavailable; }
                catch (System.Exception) { _state_RangeType = CacheState.Unavailable; }
            }
            value = _value_RangeType;
            return _state_RangeType == CacheState.Available;
        }

        public Core.Schema.Enums.SlideShowRangeType? RangeType { get { TryGetRangeType(out var v); return v; } }


        /// <summary>
        /// COM settings object taken from the constructor without a null check; every TryGet method
        /// reads from it.
        /// </summary>
        private readonly PowerPoint.SlideShowSettings _element;

        /// <summary>
        /// Each state field must begin equal to CacheState.Unknown for its first lookup to run; the
        /// fields start at the byte default, and the constructor does not set them.
        /// </summary>
        private byte _state_ShowType;
        private Core.Schema.Enums.SlideShowType? _value_ShowType;
        private byte _state_ShowWithAnimation;
        private bool? _value_ShowWithAnimation;
        private byte _state_ShowWithNarration;
        private bool? _value_ShowWithNarration;
        private byte _state_LoopUntilStopped;
        private bool? _value_LoopUntilStopped;
        private byte _state_StartingSlide;
        private int? _value_StartingSlide;
        private byte _state_EndingSlide;
        private int? _value_EndingSlide;
        private byte _state_AdvanceMode;
        private Core.Schema.Enums.SlideShowAdvanceMode? _value_AdvanceMode;
        private byte _state_RangeType;
        private Core.Schema.Enums.SlideShowRangeType? _value_RangeType;
        /// <summary>
        /// Stores the settings object only; nothing is read until a property is first requested.
        /// </summary>
        public CachedSlideShowSettings(PowerPoint.SlideShowSettings element)
        {
            _element = element;
        }
    }
}
