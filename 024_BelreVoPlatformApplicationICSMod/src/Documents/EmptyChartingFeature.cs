/*
 * Supplies a sentinel feature payload whose descriptor marks a placeholder. Every property access
 * builds a new object, so callers such as ChartingFeatureCollection compare descriptors by value,
 * not by reference.
 */
using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    public sealed class EmptyChartingFeature : IChartingFeatureData
    {
        ChartingFeatureDescriptor IChartingFeatureData.Descriptor => Descriptor;

        public static ChartingFeatureDescriptor Descriptor
        {
            get
            {
                return new ChartingFeatureDescriptor("EmptyFeature", "Empty feature to be used as a Sentinel", 2013, 5, "A");
            }
        }

        [PublicAPI]
        public static EmptyChartingFeature Instance
        {
            get
            {
                return new EmptyChartingFeature();
            }
        }
    }
}
