namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    using System;
    using System.Linq;

    using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;

    using Newtonsoft.Json;

    internal class DrawStyleManagerDeserializer
    {
        /// <summary>
        /// Responsible for deserializing the DrawStyleManager that the ChartTemplate stores for the given series.
        /// </summary>
        public static bool TryDeserializeDrawStyleManager(ChartTemplate chartTemplate, BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Series series, out IDrawStyleManager drawStyleManager)
        {
            drawStyleManager = null;

            // Templates older than 6.8 store no draw style managers, so any 6.x below minor 8, or
            // a major below 6, returns false.
            if (chartTemplate.Version.Major < 6
                || (chartTemplate.Version.Major == 6 && chartTemplate.Version.Minor < 8))
            {
                // this is not an error, we just generate the DrawStyleManager on the fly
                return false;
            }

            // find the corresponding serialized drawStyleManager
            var serializedDrawStyleManager = chartTemplate.DrawStyleManagers.DrawStyleManagerItems.Where(
                item => item.SeriesName.Equals(series.Name)).SingleOrDefault();
            if (serializedDrawStyleManager == null)
            {
                // this is not an error, we just generate the DrawStyleManager on the fly
                return false;
            }

            // Try to deserialize it
            try
            {
                DrawStyleManagerInfo drawStyleManagerInfo = JsonConvert.DeserializeObject<DrawStyleManagerInfo>(serializedDrawStyleManager.DrawStyleManagerJson);
                drawStyleManager = Model.DrawStyleManager.DeserializeDrawStyleManager(drawStyleManagerInfo);

                return true;
            }
            catch (Exception e)
            {
                // Any failure in either deserialization step is rethrown as a FormatException
                // wrapping the cause, unlike the absent cases above that return false.
                throw new FormatException("Unable to deserialize DrawStyleManagerInfo object", e);
            }
        }
    }
}
