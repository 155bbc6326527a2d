/*
 * Converts an interop MsoOrientation value into the schema Orientation. Mixed, Horizontal and
 * Vertical map one-to-one, and every other value goes through the default label to Unknown. The
 * class is public, but its only method is internal.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using Microsoft.Office.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    public static class OrientationEnumConverter
    {
        internal static Orientation ConvertOrientation(MsoOrientation msoOrientation)
        {
            switch (msoOrientation)
            {
                case MsoOrientation.msoOrientationMixed:
                    return Orientation.Mixed;
                case MsoOrientation.msoOrientationHorizontal:
                    return Orientation.Horizontal;
                case MsoOrientation.msoOrientationVertical:
                    return Orientation.Vertical;
                default:
                    return Orientation.Unknown;
            }
        }
    }
}
