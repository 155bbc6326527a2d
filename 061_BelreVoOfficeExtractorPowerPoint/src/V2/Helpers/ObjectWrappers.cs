using System;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using MsOffice = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

/// <summary>
/// Simple wrapper describing a stored section entry.
/// </summary>
public sealed class SectionProxy
{
    /// <summary>
    /// The index is kept next to the properties object because SectionProperties addresses each
    /// section by position.
    /// </summary>
    internal SectionProxy(MsOffice.SectionProperties properties, int index)
    {
        Properties = properties;
        Index = index;
    }

    /// <summary>
    /// Gets the section properties.
    /// </summary>
    public MsOffice.SectionProperties Properties { get; }

    /// <summary>
    /// Gets the index of the section.
    /// </summary>
    public int Index { get; }
}

/// <summary>
/// Wrapper describing a stored color entry.
/// </summary>
public sealed class ExtraColorEntry
{
    internal ExtraColorEntry(int oleRgb)
    {
        OleRgb = oleRgb;
    }

    /// <summary>
    /// Gets the OLE color value.
    /// </summary>
    public int OleRgb { get; }
}

/// <summary>
/// Wrapper describing a tag entry.
/// </summary>
public sealed class TagEntry
{
    internal TagEntry(string name, string value)
    {
        Name = name;
        Value = value;
    }

    /// <summary>
    /// Tag name.
    /// </summary>
    public string Name { get; }

    /// <summary>
    /// Tag value.
    /// </summary>
    public string Value { get; }
}

/// <summary>
/// Wrapper describing a cell border entry.
/// </summary>
public sealed class CellBorderEntry
{
    internal CellBorderEntry(CellBorderType type, MsOffice.LineFormat lineFormat)
    {
        Type = type;
        LineFormat = lineFormat;
    }

    /// <summary>
    /// Border type (Top, Bottom, Left, Right).
    /// </summary>
    public CellBorderType Type { get; }

    /// <summary>
    /// Line format reference.
    /// </summary>
    public MsOffice.LineFormat LineFormat { get; }
}

/// <summary>
/// Wrapper describing a document property entry.
/// </summary>
public sealed class DocumentPropertyEntry
{
    internal DocumentPropertyEntry(string name, DocumentPropertyType type, object? rawValue)
    {
        Name = name;
        Type = type;

        // A default type is treated as a string, so an unset type still yields a text value when
        // the raw value is not null.
        StringValue = type == default(DocumentPropertyType) || type == DocumentPropertyType.String
            ? (rawValue?.ToString())
            : null;

        FloatValue =
            type == DocumentPropertyType.Float
            ? rawValue switch
            {
                double d => d,
                float f => f,
                IConvertible convertible => Convert.ToDouble(convertible),
                _ => (double?)null
            }
            : null;

        // Convert.ToInt32 rounds fractional input, so 2.5 becomes 2 and 3.5 becomes 4, and it
        // throws when the value is outside the Int32 range.
        NumberValue =
            type == DocumentPropertyType.Number
            ? rawValue switch
            {
                int i => i,
                IConvertible convertible => Convert.ToInt32(convertible),
                _ => (int?)null
            }
            : null;

        // A boolean property whose raw value is not a real bool yields null instead of being
        // converted.
        BooleanValue =
            type == DocumentPropertyType.Boolean
            && rawValue is bool b
            ? b
            : (bool?)null;

        DateValue =
            type == DocumentPropertyType.Date
            ? ResolveDateValue(rawValue)
            : null;
    }

    /// <summary>
    /// Accepts a DateTime or a string parsed with the current culture; any other value, or text
    /// that fails to parse, gives null.
    /// </summary>
    static DateTime? ResolveDateValue(object? rawValue)
    {
        return rawValue switch
        {
            DateTime dt => ToUtc(dt),
            string text when DateTime.TryParse(
                    text,
                    System.Globalization.CultureInfo.CurrentCulture,
                    System.Globalization.DateTimeStyles.None,
                    out var parsed)
                => ToUtc(parsed),
            _ => (DateTime?)null
        };
    }

    /// <summary>
    /// Unspecified kinds are taken as local time; with a UTC+2 offset, 10:00 Unspecified becomes
    /// 08:00 UTC.
    /// </summary>
    static DateTime ToUtc(DateTime dt)
    {
        return dt.Kind == DateTimeKind.Utc
            ? dt
            : DateTime.SpecifyKind(dt, DateTimeKind.Local).ToUniversalTime();
    }

    /// <summary>
    /// Gets the custom property name.
    /// </summary>
    public string Name { get; }

    /// <summary>
    /// Gets the custom property type.
    /// </summary>
    public DocumentPropertyType Type { get; }

    /// <summary>
    /// Gets the string representation of the property value, if applicable.
    /// </summary>
    public string? StringValue { get; }

    /// <summary>
    /// Gets the floating point value, if applicable.
    /// </summary>
    public double? FloatValue { get; }

    /// <summary>
    /// Gets the integer value, if applicable.
    /// </summary>
    public int? NumberValue { get; }

    /// <summary>
    /// Gets the boolean value, if applicable.
    /// </summary>
    public bool? BooleanValue { get; }

    /// <summary>
    /// Gets the date value, if applicable.
    /// </summary>
    public DateTime? DateValue { get; }
}
