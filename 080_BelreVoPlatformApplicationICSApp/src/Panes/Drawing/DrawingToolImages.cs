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
            // Several tools share an icon: MaxLine and MinLine reuse the horizontal line image
            // used by HorzLine.
            switch (tool)
            {
                case DrawingTools.CrossHairs: return "SvgDrawingTools/crossHairs.svg";
                case DrawingTools.Zoom: return "SvgDrawingTools/zoom.svg";
                case DrawingTools.TrendLine: return "SvgDrawingTools/trendline.svg";
                case DrawingTools.FibRetracement: return "SvgDrawingTools/fRetrace.svg";
                case DrawingTools.FibArc: return "SvgDrawingTools/fArc.svg";
                case DrawingTools.FibTimeZone: return "SvgDrawingTools/fTimeZone.svg";
                case DrawingTools.FibFan: return "SvgDrawingTools/fFan.svg";
                case DrawingTools.Fan: return "SvgDrawingTools/gannFan.svg";
                case DrawingTools.Change: return "SvgDrawingTools/change.svg";
                case DrawingTools.HorzLine: return "SvgDrawingTools/horizLine.svg";
                case DrawingTools.VertLine: return "SvgDrawingTools/vertLine.svg";
                case DrawingTools.Regression: return "SvgDrawingTools/regression.svg";
                case DrawingTools.MaxLine: return "SvgDrawingTools/horizLine.svg";
                case DrawingTools.MinLine: return "SvgDrawingTools/horizLine.svg";
                case DrawingTools.AverageLine: return "SvgDrawingTools/avdSD.svg";
                case DrawingTools.QuadLines: return "SvgDrawingTools/quadrantLines.svg";
                case DrawingTools.TironeLines: return "SvgDrawingTools/tironeLines.svg";
                case DrawingTools.Rectangle: return "SvgDrawingTools/rectangle.svg";
                case DrawingTools.Circle: return "SvgDrawingTools/circle.svg";
                case DrawingTools.Arrow: return "SvgDrawingTools/arrow.svg";
                case DrawingTools.Textbox: return "SvgDrawingTools/textbox.svg";
                case DrawingTools.AverageSeriesTextbox: return "SvgDrawingTools/seriestextbox.svg";
            }

            // Any tool without a case, including values added to the enum later, falls back to a
            // blank icon rather than failing.
            return "SvgIcons/blank.svg";
        }


        #endregion Static

        #endregion Methods
    }
}
