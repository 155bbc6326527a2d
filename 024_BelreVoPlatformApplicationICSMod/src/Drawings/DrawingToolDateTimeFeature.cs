/*
 * Groups drawing-tool date/time records under a string key and exposes them as charting feature
 * data. Because of opt-in serialization, only the grouped dictionary is written to JSON, under the
 * name set on its field. Records for each key build up in the order they are added. Both static
 * and interface access identify the feature by the same descriptor.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Model.Documents;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    [JsonObject(MemberSerialization.OptIn)]
    public class DrawingToolDateTimeFeature : IChartingFeatureData
    {
        public DrawingToolDateTimeFeature() 
        {
            _drawingToolDates = new Dictionary<string, List<DrawingToolDateTimeInfo>>();
        }

        /// <summary>
        /// Appends to the list for this identifier, creating an empty list the first time the key
        /// is seen; duplicate records are kept.
        /// </summary>
        public void AddDrawingToolDates(string identifier, DrawingToolDateTimeInfo drawingToolDateTimeInfo)
        {
            Contract.Requires(identifier != null);
            Contract.Requires(drawingToolDateTimeInfo != null);

            if (!_drawingToolDates.ContainsKey(identifier))
            {
                _drawingToolDates.Add(identifier, new List<DrawingToolDateTimeInfo>());
            }

            _drawingToolDates[identifier].Add(drawingToolDateTimeInfo);
        }

        public IEnumerable<DrawingToolDateTimeInfo> GetDrawingToolDates(string identifier)
        {
            Contract.Requires(identifier != null);

            // Yields null rather than an empty sequence when the identifier has no entries,
            // because TryGetValue leaves dti at its default.
            List<DrawingToolDateTimeInfo> dti;
            _drawingToolDates.TryGetValue(identifier, out dti);

            return dti;
        }

        [JsonProperty("DrawingToolDatesBySeries")]
        private readonly Dictionary<string, List<DrawingToolDateTimeInfo>> _drawingToolDates;

        /// <summary>
        /// Builds a new descriptor on every access; the explicit interface property forwards here,
        /// so both build it from the same arguments.
        /// </summary>
        public static ChartingFeatureDescriptor Descriptor
        {
            get { return new ChartingFeatureDescriptor("DrawingToolDateTimeData", "Drawing Tools Intraday Serialization Support", 2013, 5, "A"); }
        }

        ChartingFeatureDescriptor IChartingFeatureData.Descriptor
        {
            get { return DrawingToolDateTimeFeature.Descriptor; }
        }
    }
}
