/*
 * Saves, restores and migrates a chart's primary y-axis position as a serialized charting feature.
 * Extract copies the chart's current position into a feature record and adds it to the collection.
 * Populate sets the chart's position from the first source that yields a value: the stored
 * feature, then a legacy attribute on the chart template, then the state wrapper's value.
 * Prototype loads skip both the stored feature and the template, so they always take the state
 * value. When Upgrade finds the legacy attribute it also strips it from the template.
 */
using System.Diagnostics.Contracts;
using BelreVo.Interop.WelleDor;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Utilities;
using JetBrains.Annotations;
using Newtonsoft.Json;
using Pure = System.Diagnostics.Contracts.PureAttribute;

namespace BelreVo.Platform.Application.ICS.Model.Axis
{
    [JsonObject(MemberSerialization.OptIn)]
    public class PrimaryYAxisFeature : IChartingFeatureData
    {
        /// <summary>
        /// A new descriptor is built on each access. Its identifier is the key Read uses to find
        /// the stored feature.
        /// </summary>
        public static ChartingFeatureDescriptor Descriptor => new ChartingFeatureDescriptor(
            featureIdentifier: "Primary Y Axis",
            description: "Set the default Y axis position",
            releasedMajorVersion: 2013,
            releasedMinorVersion: 6,
            releasedLetterVersion: "A");

        ChartingFeatureDescriptor IChartingFeatureData.Descriptor => Descriptor;

        [JsonProperty("PrimaryYAxisPosition")]
        public YAxisPosition PrimaryYAxisPosition { get; set; }

        public static void Populate(
            [NotNull] ICS_Chart chart,
            [NotNull] ChartTemplate template,
            [NotNull] ChartingFeatureCollection features,
            [NotNull] ICS_State state,
            bool isPrototype)
        {
            Contract.Requires(chart != null);
            Contract.Requires(template != null);
            Contract.Requires(features != null);
            Contract.Requires(state != null);

            // With isPrototype false and no stored feature, Upgrade runs. It returns Left when
            // neither attribute list holds the position, so the state value is reached only for
            // prototypes or for a legacy value that is unparsable or unmapped.
            YAxisPosition primaryYAxisPosition =
                Read(features, isPrototype) ??
                Upgrade(template, isPrototype) ??
                state.Wrapper.PrimaryYAxisPosition;

            chart.PrimaryYAxisPosition = primaryYAxisPosition;
        }

        public static void Extract(
            [NotNull] ICS_Chart chart,
            [NotNull] ChartingFeatureCollection features)
        {
            Contract.Requires(chart != null);
            Contract.Requires(features != null);

            var data = new PrimaryYAxisFeature
            {
                PrimaryYAxisPosition = chart.PrimaryYAxisPosition
            };

            features.AddFeature(new ChartingFeature<PrimaryYAxisFeature>(data));
        }

        [Pure]
        private static YAxisPosition? Read(
            [NotNull] ChartingFeatureCollection features,
            bool isPrototype)
        {
            Contract.Requires(features != null);

            // Prototypes ignore stored data, so Populate moves on to the next source.
            if (isPrototype)
            {
                return null;
            }

            var container = features.GetFeature<PrimaryYAxisFeature>(Descriptor.FeatureIdentifier);
            return container?.GetFeature().PrimaryYAxisPosition;
        }

        private static YAxisPosition? Upgrade(
            [NotNull] ChartTemplate template,
            bool isPrototype)
        {
            Contract.Requires(template != null);

            if (isPrototype)
            {
                return null;
            }

            var uiAttributes = template.Chart.Attributes.GenerateAttributeDictionary();
            var appAttributes = template.Chart.AppAttributes.GenerateAttributeDictionary();

            string value;
            // The UI list takes precedence when both lists hold the key, because the app lookup
            // runs only after the UI lookup fails.
            if (!uiAttributes.TryGetValue(FdsChartConstants.YAxisPosition, out value) &&
                !appAttributes.TryGetValue(FdsChartConstants.YAxisPosition, out value))
            {
                return YAxisPosition.Left;
            }

            // The key is removed from both dictionaries and the lists are written back onto the
            // template. The legacy attribute is consumed here, and a second Upgrade on the same
            // template falls to the Left branch.
            uiAttributes.Remove(FdsChartConstants.YAxisPosition);
            appAttributes.Remove(FdsChartConstants.YAxisPosition);

            template.Chart.Attributes = uiAttributes.GenerateAttributeList();
            template.Chart.AppAttributes = appAttributes.GenerateAttributeList();

            int yAxisPosition;
            // The text is read as an integer AxisPosition. A non-number, or a value with no
            // YAxisPosition mapping, gives null, even though the attribute has already been
            // removed.
            return int.TryParse(value, out yAxisPosition)
                ? ((AxisPosition) yAxisPosition).ToYAxisPosition()
                : null;
        }
    }
}
