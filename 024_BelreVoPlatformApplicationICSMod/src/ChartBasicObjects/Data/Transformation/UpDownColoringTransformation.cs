namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    using System.Linq;
    using BelreVo.Platform.Application.ICS.Utilities;

    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Windows.Media;

    /// <summary>
    /// Colors the value according to whether its up or down
    /// </summary>
    public class UpDownColoringTransformation : IIntradayTransformation
    {
        public const string Id = "Up Down Coloring";

        private readonly int _upColor;
        private readonly int _downColor;
        private readonly int _neutralColor;
        /// <summary>
        /// The last two points seen are kept across calls so the next batch is compared two points
        /// back.
        /// </summary>
        private DataPoint _previousValue;
        private DataPoint _twoValuesAgo;

        public UpDownColoringTransformation(Color upColor, Color downColor, Color neutralColor) 
            : this(FdsChartUtilities.ColorToFdsChartAttributeValue(upColor), 
            FdsChartUtilities.ColorToFdsChartAttributeValue(downColor), 
            FdsChartUtilities.ColorToFdsChartAttributeValue(neutralColor))
        {
          
        }

        private UpDownColoringTransformation(int upColor, int downColor, int neutralColor)
        {
            this._upColor = upColor;
            this._downColor = downColor;
            this._neutralColor = neutralColor;
        }




        public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn)
        {
            Contract.Requires(rtTicksIn != null);
            DataPoint[] ticks = rtTicksIn["Value"];
            // On the first call both references fall back to the first tick, so it compares equal
            // to itself and takes the neutral colour.
            DataPoint twoValuesAgo = _twoValuesAgo ?? ticks.FirstOrDefault();
            DataPoint previousValue = _previousValue ?? ticks.FirstOrDefault();

            DataPoint[] results;
            // With history present, a two-tick batch is treated as the second newest point plus
            // one new point, and only the newest is coloured.
            if (_twoValuesAgo != null && _previousValue != null && ticks.Length == 2)
            {
                results = new DataPoint[ticks.Length - 1];
                //If the TV data is less than 30 seconds old, the data feed won't report and update when we only ask for the latest
                //in this case, we will assume that the first new data point we get is really the second of two new points 
                //that need to get calculated and so we will shift the points to behave as if that was the case
                _twoValuesAgo = ReferenceEquals(_twoValuesAgo, ticks[ticks.Length - 2]) ? _twoValuesAgo : ticks[ticks.Length - 2];
                twoValuesAgo = _twoValuesAgo; //twoValuesAgo is now the second newest record
                DataPoint currentRecord = ticks[ticks.Length - 1];
                // Colour compares against the point two back, not the immediately preceding one.
                int change = currentRecord.Y.Value.CompareTo(twoValuesAgo.Y.Value);
                int color = _neutralColor;
                if (change > 0)
                {
                    color = _upColor;
                }
                else if (change < 0)
                {
                    color = _downColor;
                }
                results[ticks.Length-2] = new DataPoint(currentRecord.X.Value, color);
            }
            else
            {
                results = new DataPoint[ticks.Length];
                for (int index = 0; index < ticks.Length; index++)
                {
                    var currentPoint = ticks[index];
                    bool newDailyBar = currentPoint.X.CreatedNewBin || currentPoint.Y.CreatedNewBin;
                    // When a new bin starts the point is compared with the previous point instead
                    // of the one two back.
                    int change = currentPoint.Y.Value.CompareTo(newDailyBar ? previousValue.Y.Value : twoValuesAgo.Y.Value);
                    int color = _neutralColor;
                    if (change > 0)
                    {
                        color = _upColor;
                    }
                    else if (change < 0)
                    {
                        color = _downColor;
                    }
                    results[index] = new DataPoint(currentPoint.X.Value, color);
                    twoValuesAgo = previousValue;
                    previousValue = currentPoint;
                }
                // State is stored only on this branch; the two-tick branch updates _twoValuesAgo
                // but leaves _previousValue as is.
                _previousValue = previousValue;
                _twoValuesAgo = twoValuesAgo;
            }

            return results;
        }

        public IIntradayTransformation Copy()
        {
            return new UpDownColoringTransformation(_upColor, _downColor, _neutralColor);
        }

    }
}
