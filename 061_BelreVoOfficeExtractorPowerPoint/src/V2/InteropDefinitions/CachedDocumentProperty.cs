/*
 * Wraps one DocumentPropertyEntry and lazily reads its name, type and typed values through
 * DocumentPropertyDefinition, each at most once. Each value has its own state byte, so reading
 * StringValue neither triggers nor affects the reads of FloatValue, NumberValue, BooleanValue or
 * DateValue. A null from the definition or any exception is cached as state 2, which gives false
 * from the TryGet method and null from the property. A non-null result is cached as state 1.
 * Nothing clears these states, so each value reflects the entry as it was first read.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

using System;
using System.Runtime.InteropServices;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

/// <summary>
/// Holds seven independent caches, one per value, and shares no state with other instances.
/// </summary>
public sealed class CachedDocumentProperty : ICachedDocumentProperty
{
    /// <summary>
    /// The entry that every read goes through; Element exposes it unchanged.
    /// </summary>
    private readonly DocumentPropertyEntry _element;

            // Property cache for: Name: string — 1 = cached, 2 = missing or failed
            private byte _state_Name;
            private string _value_Name;

            // Property cache for: Type: DocumentPropertyType? — 1 = cached, 2 = missing or failed
            private byte _state_Type;
            private DocumentPropertyType? _value_Type;

            // Property cache for: StringValue: string — 1 = cached, 2 = missing or failed
            private byte _state_StringValue;
            private string _value_StringValue;

            // Property cache for: FloatValue: double? — 1 = cached, 2 = missing or failed
            private byte _state_FloatValue;
            private double? _value_FloatValue;

            // Property cache for: NumberValue: int? — 1 = cached, 2 = missing or failed
            private byte _state_NumberValue;
            private int? _value_NumberValue;

            // Property cache for: BooleanValue: bool? — 1 = cached, 2 = missing or failed
            private byte _state_BooleanValue;
            private bool? _value_BooleanValue;

            // Property cache for: DateValue: DateTime? — 1 = cached, 2 = missing or failed
            private byte _state_DateValue;
            private DateTime? _value_DateValue;

            /// <summary>
            /// Performs no reads; the first TryGet call for each value does that.
            /// </summary>
            public CachedDocumentProperty(DocumentPropertyEntry element)
            {
                _element = element;
            }

            public DocumentPropertyEntry Element => _element;
            /// <summary>
            /// On the first call, reads the name. A non-null name gives state 1 and true; null or
            /// any exception gives state 2 and false with value null. Later calls return the stored
            /// outcome directly.
            /// </summary>
            public bool TryGetName(out string value)
            {
                if (_state_Name == 0)
                {
                    try
                    {
                        _value_Name = DocumentPropertyDefinition.Name(_element);
                        _state_Name = (byte)(_value_Name == null ? 2 : 1);
                    }
                    catch (COMException) { _state_Name = 2; }
                    catch (Exception) { _state_Name = 2; }
                }
                value = _value_Name;
                return _state_Name == 1;
            }

            /// <summary>
            /// Returns the cached name or null; here failure and absence both look like null.
            /// </summary>
            public string Name
            {
                get
                {
                    TryGetName(out var value);
                    return value;
                }
            }
            /// <summary>
            /// Type is a nullable enum, so a null result is treated as missing rather than as a
            /// default enum member.
            /// </summary>
            public bool TryGetType(out DocumentPropertyType? value)
            {
                if (_state_Type == 0)
                {
                    try
                    {
                        _value_Type = DocumentPropertyDefinition.Type(_element);
                        _state_Type = (byte)(_value_Type == null ? 2 : 1);
                    }
                    catch (COMException) { _state_Type = 2; }
                    catch (Exception) { _state_Type = 2; }
                }
                value = _value_Type;
                return _state_Type == 1;
            }

            public DocumentPropertyType? Type
            {
                get
                {
                    TryGetType(out var value);
                    return value;
                }
            }
            /// <summary>
            /// An empty string is non-null, so it counts as a cached value and returns true; only
            /// null reports false.
            /// </summary>
            public bool TryGetStringValue(out string value)
            {
                if (_state_StringValue == 0)
                {
                    try
                    {
                        _value_StringValue = DocumentPropertyDefinition.StringValue(_element);
                        _state_StringValue = (byte)(_value_StringValue == null ? 2 : 1);
                    }
                    catch (COMException) { _state_StringValue = 2; }
                    catch (Exception) { _state_StringValue = 2; }
                }
                value = _value_StringValue;
                return _state_StringValue == 1;
            }

            public string StringValue
            {
                get
                {
                    TryGetStringValue(out var value);
                    return value;
                }
            }
            /// <summary>
            /// A stored 0.0 is a real value with state 1; only null gives state 2, so zero and
            /// missing stay distinguishable.
            /// </summary>
            public bool TryGetFloatValue(out double? value)
            {
                if (_state_FloatValue == 0)
                {
                    try
                    {
                        _value_FloatValue = DocumentPropertyDefinition.FloatValue(_element);
                        _state_FloatValue = (byte)(_value_FloatValue == null ? 2 : 1);
                    }
                    catch (COMException) { _state_FloatValue = 2; }
                    catch (Exception) { _state_FloatValue = 2; }
                }
                value = _value_FloatValue;
                return _state_FloatValue == 1;
            }

            public double? FloatValue
            {
                get
                {
                    TryGetFloatValue(out var value);
                    return value;
                }
            }
            /// <summary>
            /// For example, if the first call returns 42, state becomes 1 and the method yields
            /// true and 42. If the first call throws instead, it yields false and null on that call
            /// and every later one.
            /// </summary>
            public bool TryGetNumberValue(out int? value)
            {
                if (_state_NumberValue == 0)
                {
                    try
                    {
                        _value_NumberValue = DocumentPropertyDefinition.NumberValue(_element);
                        _state_NumberValue = (byte)(_value_NumberValue == null ? 2 : 1);
                    }
                    catch (COMException) { _state_NumberValue = 2; }
                    catch (Exception) { _state_NumberValue = 2; }
                }
                value = _value_NumberValue;
                return _state_NumberValue == 1;
            }

            public int? NumberValue
            {
                get
                {
                    TryGetNumberValue(out var value);
                    return value;
                }
            }
            /// <summary>
            /// False is a real value cached with state 1; only null or an exception reports false
            /// from this method.
            /// </summary>
            public bool TryGetBooleanValue(out bool? value)
            {
                if (_state_BooleanValue == 0)
                {
                    try
                    {
                        _value_BooleanValue = DocumentPropertyDefinition.BooleanValue(_element);
                        _state_BooleanValue = (byte)(_value_BooleanValue == null ? 2 : 1);
                    }
                    catch (COMException) { _state_BooleanValue = 2; }
                    catch (Exception) { _state_BooleanValue = 2; }
                }
                value = _value_BooleanValue;
                return _state_BooleanValue == 1;
            }

            public bool? BooleanValue
            {
                get
                {
                    TryGetBooleanValue(out var value);
                    return value;
                }
            }
            /// <summary>
            /// The returned DateTime is cached as given; no conversion or time zone handling
            /// happens here.
            /// </summary>
            public bool TryGetDateValue(out DateTime? value)
            {
                if (_state_DateValue == 0)
                {
                    try
                    {
                        _value_DateValue = DocumentPropertyDefinition.DateValue(_element);
                        _state_DateValue = (byte)(_value_DateValue == null ? 2 : 1);
                    }
                    catch (COMException) { _state_DateValue = 2; }
                    catch (Exception) { _state_DateValue = 2; }
                }
                value = _value_DateValue;
                return _state_DateValue == 1;
            }

            /// <summary>
            /// Returns the cached date or null, without saying whether the read failed or the value
            /// was absent.
            /// </summary>
            public DateTime? DateValue
            {
                get
                {
                    TryGetDateValue(out var value);
                    return value;
                }
            }
}
