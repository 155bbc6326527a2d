/*
 * Maps each drawing tool value to the resource path of its SVG icon, as an extension method on
 * DrawingTools, so callers can write tool.GetImageName(). Tools with a case get a path under
 * SvgDrawingTools, and any other value falls back to a blank icon under SvgIcons.
 */
namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    #region Using Statements

    using BelreVo.Platform.Application.ICS.General.Drawings;

    #endregion Using Statements

    /// <summary>
    /// The DrawingToolImages class that holds the drawing tool images
    /// </summary>
    internal static class DrawingToolImages
    {
        #region Methods

        #region Static

        /// <summary>
        /// Gets the drawing tool image name based on the drawing tool.
        /// </summary>
        /// <param name="tool">The drawing tool to get the image for</param>
        /// <returns>The resource name of the image for the tool</returns>
        internal static string GetImageName(this DrawingTools tool)
        {
            // Each case returns at once, so there is no fall-through and the order of the cases
            // has no effect on the result.
            switch (tool)
            {
                case DrawingTools.Crosshairs: return "SvgDrawingTools/crossHairs.svg";
                case DrawingTools.Zoom: return "SvgDrawingTools/zoom.svg";
                case DrawingTools.Trendlines: return "SvgDrawingTools/trendline.svg";
                case DrawingTools.FibonacciRetracements: return "SvgDrawingTools/fRetrace.svg";
                case DrawingTools.FibonacciArc: return "SvgDrawingTools/fArc.svg";
                case DrawingTools.FibonacciTime: return "SvgDrawingTools/fTimeZone.svg";
                case DrawingTools.FibonacciFan: return "SvgDrawingTools/fFan.svg";
                case DrawingTools.GannFan: return "SvgDrawingTools/gannFan.svg";
                case DrawingTools.PriceChangeTool: return "SvgDrawingTools/change.svg";
                case DrawingTools.HorizontalReferenceLine: return "SvgDrawingTools/horizLine.svg";
                case DrawingTools.VerticalReferenceLine: return "SvgDrawingTools/vertLine.svg";
                case DrawingTools.RegressionLine: return "SvgDrawingTools/regression.svg";
                // MaxLine and MinLine reuse the horizontal reference line image, so
                // HorizontalReferenceLine, MaxLine and MinLine all map to horizLine.svg, and
                // replacing that file changes all three icons.
                case DrawingTools.MaxLine: return "SvgDrawingTools/horizLine.svg";
                case DrawingTools.MinLine: return "SvgDrawingTools/horizLine.svg";
                case DrawingTools.Average: return "SvgDrawingTools/avdSD.svg";
                case DrawingTools.QuadrantLines: return "SvgDrawingTools/quadrantLines.svg";
                case DrawingTools.TironeLevels: return "SvgDrawingTools/tironeLines.svg";
                case DrawingTools.Rectangle: return "SvgDrawingTools/rectangle.svg";
                case DrawingTools.Circle: return "SvgDrawingTools/circle.svg";
                case DrawingTools.Arrow: return "SvgDrawingTools/arrow.svg";
                case DrawingTools.TextBox: return "SvgDrawingTools/textbox.svg";
                // SeriesTextBox has its own image, separate from the one for TextBox.
                case DrawingTools.SeriesTextBox: return "SvgDrawingTools/seriestextbox.svg";
            }

            // Any DrawingTools value without a case above gets the blank icon rather than an
            // exception, so a tool with no mapping shows an empty image instead of failing.
            return "SvgIcons/blank.svg";
        }


        #endregion Static

        #endregion Methods
    }
}
