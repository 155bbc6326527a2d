using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows.Media;

using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    /// <summary>
    /// Computer which adds a derived series with
    /// alternating colors for change of days.
    /// </summary>
    public class AlternatingDaysTransformation : IIntradayTransformation
    {
        /// <summary>
        /// Identifier for this transformation type.
        /// </summary>
        public const string Id = "AlternatingDaysTransformation";

        /// <summary>
        /// Internal storage for the first color encoded as RGB value.
        /// </summary>
        private readonly int _color1;

        /// <summary>
        /// Internal storage for the second color encoded as RGB value.
        /// </summary>
        private readonly int _color2;

        /// <summary>
        /// Used to store last processed value in transformed series.
        /// </summary>
        private DateTime? _prevXValue;

        /// <summary>
        /// Used to store last color assigned in transformed series.
        /// </summary>
        private int? _prevColor;

        /// <summary>
        /// Initializes a new instance of the <see cref="AlternatingDaysTransformation"/> class.
        /// </summary>
        /// <param name="color1">The color1.</param>
        /// <param name="color2">The color2.</param>
        public AlternatingDaysTransformation(Color color1, Color color2) : this(
                    FdsChartUtilities.ColorToFdsChartAttributeValue(color1),
                    FdsChartUtilities.ColorToFdsChartAttributeValue(color2))
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="AlternatingDaysTransformation" /> class.
        /// </summary>
        /// <param name="color1">The color1.</param>
        /// <param name="color2">The color2.</param>
        private AlternatingDaysTransformation(int color1, int color2)
        {
            _color1 = color1;
            _color2 = color2;
        }

        /// <summary>
        /// Transform incoming real-time ticks (RT) into outgoing one.
        /// </summary>
        /// <param name="rtTicksIn">Incoming RT ticks, already sorted by time.</param>
        /// <returns>Outgoing RT ticks, also sorted by time.</returns>
        /// <remarks>
        /// Implementation must ensure that:
        /// - return value is not null
        /// - if arg is empty, return value should be empty (not null)
        /// </remarks>
        /// <seealso cref="IIntradayTransformation.TransformRT"/>
        public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn)
        {
            Contract.Requires(rtTicksIn != null);

            // Only the "Value" series is read; a missing key throws KeyNotFoundException.
            var rtTicksOut = new DataPoint[rtTicksIn["Value"].Length];
            var dataEmpty = false;
            if (!rtTicksIn["Value"].Any())
            {
                dataEmpty = true;
            }
            else if (!(rtTicksIn["Value"].First().X.Value is DateTime))
            {
                dataEmpty = true;
            }

            if (dataEmpty)
            {
                // Empty or non-date input is returned as is, not colored, and the stored last date
                // is left unchanged.
                return rtTicksIn["Value"];
            }
            
            // The last date from the previous call is kept, so the color alternation continues
            // across batches instead of restarting.
            var prevX = _prevXValue.HasValue ? _prevXValue.Value : (DateTime)rtTicksIn["Value"].First().X.Value;
            // Each call continues from the last color used, so a batch whose first tick is on the
            // same day as the last one keeps that color.
            var nextColor = _prevColor ?? _color1;

            for (var i = 0; i < rtTicksIn["Value"].Length; i++)
            {
                var tick = rtTicksIn["Value"][i];
                var x = (DateTime)tick.X.Value;

                // Only the day of month is compared, so two dates a whole month apart on the same
                // day keep the same color.
                if (x.Day != prevX.Day)
                {
                    nextColor = (nextColor == _color1) ? _color2 : _color1;
                }

                rtTicksOut[i] = new DataPoint(x, nextColor);
                prevX = x;
            }

            // Stored for the next call so a day change at the batch boundary is still detected.
            _prevXValue = prevX;
            _prevColor = nextColor;
            return rtTicksOut;
        }

        /// <summary>
        /// Copies this instance.
        /// </summary>
        /// <returns>Copy of this instance.</returns>
        public IIntradayTransformation Copy()
        {
            // The copy does not carry the last processed date, so it starts alternating afresh.
            return new AlternatingDaysTransformation(_color1, _color2);
        }
    }
}
