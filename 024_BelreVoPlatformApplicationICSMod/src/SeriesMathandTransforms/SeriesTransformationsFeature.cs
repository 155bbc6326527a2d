/*
 * Registers a charting feature that holds no data of its own. ExtractFeature adds a new
 * SeriesTransformationsFeature to a collection, and the static Descriptor identifies it. A static
 * helper also seeds variable swaps for series ids that TechnicalIndicatorsFeature reports as
 * upgradable.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Serialization.TechnicalIndicatorsFeature;

#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms
{
    [JsonObject(MemberSerialization.OptIn)]
    public class SeriesTransformationsFeature : IChartingFeatureData
    {
        public SeriesTransformationsFeature()
        {
        }

        /// <summary>
        /// Adds the varibles for safe downgrade of special handled series (esXXXX).
        /// </summary>
        /// <param name="seriesId"> The series identifier.</param>
        /// <param name="varibleSwapDictionary">The varible swap dictionary, for adding the safe downgrade variable.</param>
        public static void AddVariblesForSafeDowngradeOfSpecialHandledSeries(string seriesId,
            IDictionary<string, string> varibleSwapDictionary)
        {
            // Ids that are not upgradable leave the dictionary untouched.
            if (TechnicalIndicatorsFeature.IsUpgradableSeries(seriesId))
            {
                // For a standard Dictionary, Add throws if a key is already present, so the
                // dictionary passed in must not yet hold varDATAMODE or varRelativeCalcMethod.
                // Both keys match PlotModeTransformation's defaults.
                varibleSwapDictionary.Add("varDATAMODE", "ABS");
                varibleSwapDictionary.Add("varRelativeCalcMethod", string.Empty);
            }
        }

        public static void ExtractFeature(ChartingFeatureCollection featureCollection)
        {
            Contract.Requires(null != featureCollection);
            var plotModeTransformationFeature =
                new ChartingFeature<SeriesTransformationsFeature>(new SeriesTransformationsFeature());
            featureCollection.AddFeature(plotModeTransformationFeature);
        }

        public static ChartingFeatureDescriptor Descriptor
        {
            get
            {
                // Each access creates a new descriptor, and the explicit interface property
                // returns this same one.
                return
                    new ChartingFeatureDescriptor("SeriesTransformations",
                        "Moves tranformation apart from base series incluign the plot mode transformation if it is not baked into the base series",
                        2013, 11, "A");
            }
        }

        ChartingFeatureDescriptor IChartingFeatureData.Descriptor
        {
            get { return Descriptor; }
        }
    }
}
