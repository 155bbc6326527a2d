/*
 * Records callout settings as nullable fields; Drop, Gap and Length are plain floats whose units
 * nothing in this class defines.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class Callout
{
    public bool? Accent { get; set; }

    public CalloutAngleType? Angle { get; set; }

    public bool? AutoAttach { get; set; }

    public bool? AutoLength { get; set; }

    public bool? Border { get; set; }

    public float? Drop { get; set; }

    public CalloutDropType? DropType { get; set; }

    public float? Gap { get; set; }

    public float? Length { get; set; }

    public CalloutType? Type { get; set; }
}
