/*
 * Wraps a PowerPoint Design object and lazily reads its name and slide master through
 * DesignDefinition, each at most once, caching success as state 1 and a null result or exception
 * as state 2. SlideMaster also wraps the raw Master in a CachedMaster on first access and returns
 * that same wrapper afterwards, or null when the read failed.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.PowerPoint;

public sealed class CachedDesign : ICachedDesign
{
    private readonly Design _element;

            // Property cache for: Name: string — 1 = cached, 2 = missing or failed
            private byte _state_Name;
            private string _value_Name;

            // Property cache for: SlideMaster: Master — 1 = cached, 2 = missing or failed
            private byte _state_SlideMaster;
            private Master _value_SlideMaster;
            /// <summary>
            /// Set before the master read, so a failed read keeps SlideMaster null without
            /// retrying.
            /// </summary>
            private bool _cacheBuilt_SlideMaster;
            private CachedMaster _cache_SlideMaster;

            public CachedDesign(Design element)
            {
                _element = element;
            }

            public Design Element => _element;
            /// <summary>
            /// On the first call, a non-null name gives state 1 and true; null or any exception
            /// gives state 2 and false with value null.
            /// </summary>
            public bool TryGetName(out string value)
            {
                if (_state_Name == 0)
                {
                    try
                    {
                        _value_Name = DesignDefinition.Name(_element);
                        _state_Name = (byte)(_value_Name == null ? 2 : 1);
                    }
                    catch (COMException) { _state_Name = 2; }
                    catch (Exception) { _state_Name = 2; }
                }
                value = _value_Name;
                return _state_Name == 1;
            }

            public string Name
            {
                get
                {
                    TryGetName(out var value);
                    return value;
                }
            }

            /// <summary>
            /// Same read-once scheme as TryGetName: state 0 triggers the DesignDefinition call, and
            /// later calls return the stored result.
            /// </summary>
            public bool TryGetSlideMaster(out Master value)
            {
                if (_state_SlideMaster == 0)
                {
                    try
                    {
                        _value_SlideMaster = DesignDefinition.SlideMaster(_element);
                        _state_SlideMaster = (byte)(_value_SlideMaster == null ? 2 : 1);
                    }
                    catch (COMException) { _state_SlideMaster = 2; }
                    catch (Exception) { _state_SlideMaster = 2; }
                }
                value = _value_SlideMaster;
                return _state_SlideMaster == 1;
            }

            /// <summary>
            /// Built once, so every caller shares the returned CachedMaster and its own property
            /// caches.
            /// </summary>
            public ICachedMaster SlideMaster
            {
                get
                {
                    if (!_cacheBuilt_SlideMaster)
                    {
                        _cacheBuilt_SlideMaster = true;
                        if (TryGetSlideMaster(out var raw) && raw != null)
                            _cache_SlideMaster = new CachedMaster(raw);
                    }
                    return _cache_SlideMaster;
                }
            }
}
