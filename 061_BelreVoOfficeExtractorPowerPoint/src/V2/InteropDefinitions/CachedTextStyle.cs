/*
 * Wraps a PowerPoint TextStyle, caches its level count once, and wraps each requested level as a
 * CachedTextStyleLevel on first access. TryGetLevels checks a 1-based index against the cached
 * count and then fetches the level through TextStyleDefinition.Levels. It records successes in a
 * dictionary and failures in a set, so no index is fetched from the style twice.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using System.Collections.Generic;
    using Microsoft.Office.Interop.PowerPoint;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Interfaces;

    public sealed class CachedTextStyle : ICachedTextStyle
    {
        private readonly TextStyle _element;

        private byte _state_LevelsCount;
        private int? _value_LevelsCount;

        /// <summary>
        /// This dictionary holds only non-null wrappers, so a hit here always returns true.
        /// </summary>
        private readonly Dictionary<int, CachedTextStyleLevel> _cache_Levels = new Dictionary<int, CachedTextStyleLevel>();
        /// <summary>
        /// This set is a negative cache. An index lands here when it was out of range, when the
        /// count could not be read, or when the level failed to load, and it is then answered false
        /// without another interop call.
        /// </summary>
        private readonly HashSet<int> _missing_Levels = new HashSet<int>();

        public CachedTextStyle(TextStyle element)
        {
            _element = element;
        }

        public TextStyle Element => _element;

        public bool TryGetLevelsCount(out int? value)
        {
            if (_state_LevelsCount == 0)
            {
                try
                {
                    _value_LevelsCount = TextStyleDefinition.LevelsCount(_element);
                    _state_LevelsCount = _value_LevelsCount == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_LevelsCount = 2;
                }
                catch (Exception)
                {
                    _state_LevelsCount = 2;
                }
            }
            value = _value_LevelsCount;
            return _state_LevelsCount == 1;
        }

        public int? LevelsCount
        {
            get
            {
                TryGetLevelsCount(out var v);
                return v;
            }
        }

        // Multi-instance child caching keyed by (index)
        public bool TryGetLevels(int index, out ICachedTextStyleLevel value)
        {
            value = null;

            // Indexes below 1 are rejected before any cache lookup and are never added to the
            // missing set.
            if (index < 1)
            {
                return false;
            }

            if (_cache_Levels.TryGetValue(index, out var cached))
            {
                value = cached;
                return cached != null;
            }

            if (_missing_Levels.Contains(index))
            {
                return false;
            }

            // Validation: no cached count → can't check range
            if (!TryGetLevelsCount(out var __count) || __count == null)
            {
                // The count state never resets, so once the count is unreadable every index asked
                // for is marked missing for good.
                _missing_Levels.Add(index);
                return false;
            }

            var __count_value = __count ?? default(int);

            // Valid indexes run from 1 to the count. With a count of 5, index 5 passes because 5
            // >= 6 is false, while index 6 is marked missing.
            if (index >= (__count_value + 1))
            {
                _missing_Levels.Add(index);
                return false;
            }

            try
            {
                var default_instance = TextStyleDefinition.Levels(_element, index);

                if (default_instance != null)
                {
                    var created = new CachedTextStyleLevel(default_instance, index);
                    _cache_Levels[index] = created;
                    value = created;
                    return true;
                }
            }
            catch (System.Runtime.InteropServices.COMException)
            {
            }
            catch (Exception)
            {
            }

            // This line is reached when the helper returned null or threw, and both cases are
            // remembered as missing.
            _missing_Levels.Add(index);
            return false;
        }
    }
}
