using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers.SeriesDeserializer
{
    /// <summary>
    ///     The AlvatecChartTemplateSeriesDeserializerInput stores the input params for the AlvatecChart Series Deserializer.
    ///     These fields are optional from the perspective of the PartialChartLoadService but are used internally by the
    ///     deserializer.
    /// </summary>
    public class AlvatecChartTemplateSeriesDeserializerInput
    {
        /// <summary>
        ///     Gets or sets the Series object to deserialize
        /// </summary>
        public BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Series Series { get; set; }

        /// <summary>
        ///     Gets or sets the drawing data
        /// </summary>
        public IEnumerable<SeriesDrawingData> DrawingTools { get; set; }

        /// <summary>
        ///     Gets or sets the UseTemplateTicker flag.
        /// </summary>
        public bool UseTemplateTicker { get; set; }
    }
}
