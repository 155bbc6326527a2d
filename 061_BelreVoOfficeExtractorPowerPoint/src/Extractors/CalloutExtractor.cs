using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using MsoTriState = Microsoft.Office.Core.MsoTriState;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    /// <summary>
    /// Class to extract callout information from a PowerPoint interop object and
    /// convert into an OfficeExtractor object
    /// </summary>
    internal static class CalloutExtractor
    {
        /// <summary>
        /// Extracts the callout information from the supplied PowerPoint Callout
        /// </summary>
        /// <param name="calloutFormat">The PowerPoint callout we want to convert</param>
        /// <returns>Our business model representation of a PowerPoint callout</returns>
        internal static Callout Extract(Microsoft.Office.Interop.PowerPoint.CalloutFormat calloutFormat)
        {
            // A null callout format gives null rather than an empty Callout.
            if (calloutFormat == null)
            {
                return null;
            }

            var callout = new Callout();

            // Tri-state flags become nullable bools: msoTrue gives true, other states give false,
            // and a failed read gives null.
            MsoTriState? accent = ComSafeAccessor.TryGetAsNullable(() => calloutFormat.Accent);
            callout.Accent = accent?.Equals(MsoTriState.msoTrue);

            // Enum values are converted only when the read succeeded, so a failed read stays null
            // instead of turning into a converted default.
            callout.Angle =
                ComSafeAccessor
                    .TryGetAsNullable(() => calloutFormat.Angle)
                    .ConvertIfHasValue(CalloutEnumConverter.ConvertCalloutAngle);

            MsoTriState? autoAttach = ComSafeAccessor.TryGetAsNullable(() => calloutFormat.AutoAttach);
            callout.AutoAttach = autoAttach?.Equals(MsoTriState.msoTrue);

            MsoTriState? autoLength = ComSafeAccessor.TryGetAsNullable(() => calloutFormat.AutoLength);
            callout.AutoLength = autoLength?.Equals(MsoTriState.msoTrue);

            MsoTriState? border = ComSafeAccessor.TryGetAsNullable(() => calloutFormat.Border);
            callout.Border = border?.Equals(MsoTriState.msoTrue);

            // Drop, Gap and Length are copied as read without conversion; each is null if its own
            // read fails.
            callout.Drop = ComSafeAccessor.TryGetAsNullable(() => calloutFormat.Drop);

            callout.DropType =
                ComSafeAccessor
                    .TryGetAsNullable(() => calloutFormat.DropType)
                    .ConvertIfHasValue(CalloutEnumConverter.ConvertCalloutDropType);

            callout.Gap = ComSafeAccessor.TryGetAsNullable(() => calloutFormat.Gap);

            callout.Length = ComSafeAccessor.TryGetAsNullable(() => calloutFormat.Length);

            callout.Type =
                ComSafeAccessor
                    .TryGetAsNullable(() => calloutFormat.Type)
                    .ConvertIfHasValue(CalloutEnumConverter.ConvertCalloutType);

            return callout;
        }

        /// <summary>
        /// Extracts the callout information from the supplied ShapeRange
        /// </summary>
        /// <param name="interopShape">The ShapeRange object we want to convert</param>
        /// <returns>Our business model representation of a callout if one exists, otherwise null</returns>
        internal static Callout Extract(Microsoft.Office.Interop.PowerPoint.ShapeRange interopShape)
        {
            if (interopShape != null)
            {
                // The whole call runs inside TryGet, so a failing read of the Callout property
                // gives null rather than an exception, the same result as a null ShapeRange.
                return ComSafeAccessor.TryGet(() => Extract(interopShape.Callout));
            }

            return null;
        }
    }
}
