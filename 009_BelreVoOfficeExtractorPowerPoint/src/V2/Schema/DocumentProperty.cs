/*
 * One document property: a name, a type tag and five typed value slots; nothing in this class ties
 * Type to which slot is filled.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class DocumentProperty
{
    public string Name { get; set; }

    public DocumentPropertyType? Type { get; set; }

    public string StringValue { get; set; }

    public double? FloatValue { get; set; }

    public int? NumberValue { get; set; }

    public bool? BooleanValue { get; set; }

    public DateTime? DateValue { get; set; }
}
