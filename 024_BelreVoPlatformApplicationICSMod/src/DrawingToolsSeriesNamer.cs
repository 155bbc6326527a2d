/*
 * Builds unique series names for chart drawings by appending a per-tool tag and a running count to
 * a caller's series name, and later recognizes names that carry such a tag. GetNextSeriesName gets
 * the tag from GetDrawingSeriesBaseName, increments that tool's counter in the instance
 * dictionary, and formats the result. IsDrawingName searches a name for the same tags. Counters
 * belong to each namer instance, so separate instances number their drawings independently.
 */
using System.Collections.Generic;
using System.Text;
using BelreVo.Platform.Application.ICS.General.Drawings;

namespace BelreVo.Platform.Application.ICS.Model
{
    internal class DrawingToolsSeriesNamer
    {

        /// <summary>
        /// Holds the last number handed out for each tool. It is never reset, so numbering keeps
        /// rising for the life of this instance, whatever series name is passed.
        /// </summary>
        private Dictionary<DrawingTools, int> _counters = new Dictionary<DrawingTools, int>();

        public string GetNextSeriesName(DrawingTools tool, string seriesName)
        {
            var toolBaseName = GetDrawingSeriesBaseName(tool);
            // A tool outside the switch throws inside GetDrawingSeriesBaseName before this point,
            // so no counter is changed for it.
            if (string.IsNullOrEmpty(toolBaseName))
            {
                return string.Empty;
            }
            int counter = 0;
            // For example, on the first Circle request for "EURUSD", no entry exists, so 1 is
            // stored and "EURUSD(DT-Circle1)" is returned. The next Circle request, even for
            // another series, updates the entry to 2 and returns "...(DT-Circle2)".
            if (_counters.TryGetValue(tool, out counter))
            {
                _counters[tool] = ++counter;
            }
            else
            {
                _counters.Add(tool, ++counter);
            }
            return new StringBuilder(seriesName).Append("(").Append(toolBaseName).Append(counter.ToString()).Append(")").ToString();
        }

        /// <summary>
        /// Maps each of the sixteen supported tools to a fixed tag. Any other value throws
        /// InvalidOperationException. IsDrawingName passes only listed tools, so it never hits that
        /// branch.
        /// </summary>
        public static string GetDrawingSeriesBaseName(DrawingTools tool)
        {
            switch (tool)
            {
                case DrawingTools.Trendlines:
                    return "DT-Trend";
                case DrawingTools.HorizontalReferenceLine:
                    return "DT-HRef";
                case DrawingTools.VerticalReferenceLine:
                    return "DT-VRef";
                case DrawingTools.FibonacciRetracements:
                    return "DT-FibRet";
                case DrawingTools.FibonacciArc:
                    return "DT-FibArc";
                case DrawingTools.FibonacciFan:
                    return "DT-FibFan";
                case DrawingTools.FibonacciTime:
                    return "DT-FibTime";
                case DrawingTools.GannFan:
                    return "DT-GannFan";
                case DrawingTools.PriceChangeTool:
                    return "DT-PriceChangeTool";
                case DrawingTools.QuadrantLines:
                    return "DT-QuadrantLines";
                case DrawingTools.TironeLevels:
                    return "DT-TironeLevels";
                case DrawingTools.Circle:
                    return "DT-Circle";
                case DrawingTools.Rectangle:
                    return "DT-Rectangle";
                case DrawingTools.Arrow:
                    return "DT-Arrow";
                case DrawingTools.TextBox:
                    return "DT-TextBox";
                case DrawingTools.SeriesTextBox:
                    return "DT-SeriesTextBox";
                default:
                    throw new System.InvalidOperationException("Unsupported drawing tool");
            }
        }

        /// <summary>
        /// Returns true when any tag occurs anywhere in the name as a case-sensitive substring. For
        /// example, "EURUSD(DT-Arrow2)" matches, and so does any user text containing "DT-Arrow". A
        /// null name throws NullReferenceException on the first Contains call. The order of the
        /// checks does not change the result.
        /// </summary>
        public static bool IsDrawingName(string name)
        {
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.Trendlines)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.HorizontalReferenceLine)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.VerticalReferenceLine)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.FibonacciRetracements)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.FibonacciArc)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.FibonacciFan)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.FibonacciTime)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.GannFan)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.PriceChangeTool)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.QuadrantLines)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.TironeLevels)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.Circle)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.Arrow)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.Rectangle)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.TextBox)))
            {
                return true;
            }
            if (name.Contains(GetDrawingSeriesBaseName(DrawingTools.SeriesTextBox)))
            {
                return true;
            }
            // Reached only when none of the sixteen tags appears in the name.
            return false;
        }
    }
}
