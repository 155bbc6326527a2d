/*
 * Holds a yield curve x-axis state: the labeled plot and its label points as string-integer pairs;
 * Points keeps the sequence reference it was given.
 */
namespace BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve
{
    using System.Collections.Generic;

    public class YieldCurveXAxisState
    {
        public YieldCurveXAxisState(string labeledPlot, IEnumerable<KeyValuePair<string, int>> points)
        {
            LabeledPlot = labeledPlot;
            Points = points;
        }

        public string LabeledPlot { get; private set; }

        public IEnumerable<KeyValuePair<string, int>> Points { get; private set; }
    }
}
