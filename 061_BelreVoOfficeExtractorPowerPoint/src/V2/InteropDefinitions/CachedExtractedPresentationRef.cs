/*
 * Wraps a PowerPoint Presentation COM object and lazily reads its full name and open-presentation
 * identifier through ExtractedPresentationRefDefinition, each at most once. A non-null string is
 * cached as state 1. A null or any exception is cached as state 2, so the TryGet methods return
 * false and the properties return null. The two values are cached independently, so one failed
 * read does not affect the other.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.PowerPoint;

public sealed class CachedExtractedPresentationRef : ICachedExtractedPresentationRef
{
    /// <summary>
    /// Kept as given and exposed through Element; this class does not release or close it.
    /// </summary>
    private readonly Microsoft.Office.Interop.PowerPoint.Presentation _element;

            // Property cache for: FullName: string — 1 = cached, 2 = missing or failed
            private byte _state_FullName;
            private string _value_FullName;

            // Property cache for: OpenPresentationId: string — 1 = cached, 2 = missing or failed
            private byte _state_OpenPresentationId;
            private string _value_OpenPresentationId;

            public CachedExtractedPresentationRef(Microsoft.Office.Interop.PowerPoint.Presentation element)
            {
                _element = element;
            }

            public Microsoft.Office.Interop.PowerPoint.Presentation Element => _element;
            /// <summary>
            /// The cached FullName reflects the presentation at the first read, so a later save
            /// under a new path is not seen by this wrapper.
            /// </summary>
            public bool TryGetFullName(out string value)
            {
                if (_state_FullName == 0)
                {
                    try
                    {
                        _value_FullName = ExtractedPresentationRefDefinition.FullName(_element);
                        _state_FullName = (byte)(_value_FullName == null ? 2 : 1);
                    }
                    catch (COMException) { _state_FullName = 2; }
                    catch (Exception) { _state_FullName = 2; }
                }
                value = _value_FullName;
                return _state_FullName == 1;
            }

            public string FullName
            {
                get
                {
                    TryGetFullName(out var value);
                    return value;
                }
            }
            /// <summary>
            /// Independent of FullName: calling one does not trigger the other's read.
            /// </summary>
            public bool TryGetOpenPresentationId(out string value)
            {
                if (_state_OpenPresentationId == 0)
                {
                    try
                    {
                        _value_OpenPresentationId = ExtractedPresentationRefDefinition.OpenPresentationId(_element);
                        _state_OpenPresentationId = (byte)(_value_OpenPresentationId == null ? 2 : 1);
                    }
                    catch (COMException) { _state_OpenPresentationId = 2; }
                    catch (Exception) { _state_OpenPresentationId = 2; }
                }
                value = _value_OpenPresentationId;
                return _state_OpenPresentationId == 1;
            }

            /// <summary>
            /// Returns the cached identifier, or null when it was missing or the read threw.
            /// </summary>
            public string OpenPresentationId
            {
                get
                {
                    TryGetOpenPresentationId(out var value);
                    return value;
                }
            }
}
