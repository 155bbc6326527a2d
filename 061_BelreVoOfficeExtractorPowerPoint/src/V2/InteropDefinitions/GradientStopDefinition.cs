using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Core;
using ColorFormat = Microsoft.Office.Core.ColorFormat;
using GradientStop = Microsoft.Office.Core.GradientStop;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// The gradient stop definition.
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(Core.V2.Schema.GradientStop), typeof(GradientStopsQuery))]
    public static class GradientStopDefinition
    {
        /// <summary>
        /// Gets the position of the stop along the gradient vector of a gradient fill.
        /// Not all gradient stop attributes are definition on all gradinet types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="gs">The gs.</param>
        /// <returns>The position.</returns>
        public static float? Position(GradientStop gs)
            => gs.Position;
        
        /// <summary>
        /// Gets the transparency of the gradient stop in a gradient fill, represented as a value between 0.0 (opaque) and 1.0 (clear).
        /// Not all gradient stop attributes are definition on all gradinet types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="gs">The gs.</param>
        /// <returns>The transparency.</returns>
        public static float? Transparency(GradientStop gs)
            => gs.Transparency;

        /// <summary>
        /// Gets the color of the gradient stop as a RGB value in a gradient fill.
        /// Not all gradient stop attributes are definition on all gradinet types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="gs">The gs.</param>
        /// <returns>The color format.</returns>
        [InteropNavigation(typeof(ColorFormatDefinition))]
        public static ColorFormat Color(GradientStop gs)
            => gs.Color;
    }
}
