using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Core;
using ColorFormat = Microsoft.Office.Core.ColorFormat;
using GlowFormat = Microsoft.Office.Core.GlowFormat;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// The glow format definition.
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(Core.V2.Schema.GlowFormat), typeof(GlowFormatQuery))]
    public static class GlowFormatDefinition
    {
        /// <summary>
        /// Gets a value that represents the radius of the glow.
        /// </summary>
        /// <param name="gf">The gf.</param>
        /// <returns>The radius.</returns>
        public static float? Radius(GlowFormat gf)
            => gf.Radius;

        /// <summary>
        /// Gets a value that represents the transparency of the glow, expressed as a value between 0.0 (opaque) and 1.0 (clear).
        /// </summary>
        /// <param name="gf">The gf.</param>
        /// <returns>The transparency.</returns>
        public static float? Transparency(GlowFormat gf)
            => gf.Transparency;
        /// <summary>
        /// Gets a colorformat that represents the foreground color of the glow effect.
        /// </summary>
        /// <param name="gf">The gf.</param>
        /// <returns>The ColorFormat.</returns>
        [InteropNavigation(typeof(ColorFormatDefinition))]
        public static ColorFormat Color(GlowFormat gf)
            => gf.Color;
    }
}
