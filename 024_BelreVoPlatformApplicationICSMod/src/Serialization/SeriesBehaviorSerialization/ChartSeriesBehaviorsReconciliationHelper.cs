using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Serialization.SeriesBehaviorSerialization.FieldBinStrategyFeatures;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using TransformationDefinition = BelreVo.Platform.Application.ICS.Model.DataDefinition.TransformationDefinition;

namespace BelreVo.Platform.Application.ICS.Model.Serialization.SeriesBehaviorSerialization
{
    /// <summary>
    /// Utility class that separates and recaptures series behavior during serialization and deserialization.
    /// </summary>
    public static class ChartSeriesBehaviorsReconciliationHelper
    {
        /// <summary>
        /// Given an ICS_Series, extract any field bin strategy (outside the context of
        /// intraday transformations) and serialize them separately.
        /// </summary>
        /// <param name="chart">The ICS_Chart.</param>
        /// <param name="featureCollection">The feature collection.</param>
        public static void ChartSeriesBehaviorsSerializationHelper(ICS_Chart chart, ChartingFeatureCollection featureCollection)
        {
            Contract.Requires(chart != null, "chart != null");
            Contract.Requires(featureCollection != null, "featureCollection != null");

            // Keyed by series name; Add throws if two series anywhere in the chart share a name.
            var seriesNameToBehaviorDictionary = new Dictionary<string, SeriesBehavior>();
            var pvFeature = new PreviousCloseFeature();

            foreach (var plot in chart.Plots)
            {
                foreach (var series in plot.Series)
                {
                    var behavior = series.SeriesBehavior;
                    var seriesName = series.Name;
                    // Previous-close handling is recorded in pvFeature and stripped from the
                    // behavior first, so the saved behavior carries none of it and it is stored
                    // separately.
                    behavior = pvFeature.RegisterAndTrimOffFeature(seriesName, behavior);
                    var technicalParameters = series.TechnicalParametersManager.GetParameterList();

                    // This adds the special-handled series' variables into technicalParameters, so
                    // the resolve step below sees them as indicator variables.
                    SeriesTransformationsFeature.AddVariblesForSafeDowngradeOfSpecialHandledSeries(behavior.Id, technicalParameters);
                    // The behavior is replaced with its resolved form only when every indicator
                    // parameter of the behavior has a value in technicalParameters; otherwise it
                    // is kept as is.
                    behavior = ResolveSeriesBehaviorForBackwardsCompatablity(technicalParameters, behavior);
                    // A fresh parameter list is fetched here, so the variables added above do not
                    // take part in the label substitution.
                    behavior.Label = ChartBasicObjects.Data.Utilities.ResolveFqlFAndSubstituteVaribles(series.TechnicalParametersManager.GetParameterList(),
                        behavior.Label);

                    seriesNameToBehaviorDictionary.Add(seriesName, behavior);
                }
            }

            // Add a Feature for serializing series behaviors.
            var seriesBehaviorFeatureData = new SeriesBehaviorsFeature(seriesNameToBehaviorDictionary);
            // The behaviors feature is added even when the chart has no series, in which case it
            // holds an empty map.
            featureCollection.AddFeature(new ChartingFeature<SeriesBehaviorsFeature>(seriesBehaviorFeatureData));

            // Serialize the Previous Close Feature.
            AddPreviousCloseFeature(pvFeature, featureCollection);
        }

        /// <summary>
        /// The previous-close feature is written only when at least one series registered
        /// previous-close handling, so charts without it carry no extra feature.
        /// </summary>
        private static void AddPreviousCloseFeature(PreviousCloseFeature pvFeature, ChartingFeatureCollection cfc)
        {
            Contract.Requires(pvFeature != null, "pvFeature != null");
            Contract.Requires(cfc != null, "cfc != null");

            // Skip serializing if the pvFeature has nothing in it!
            if (pvFeature.IsEmpty == false)
            {
                cfc.AddFeature(new ChartingFeature<PreviousCloseFeature>(pvFeature));
            }
        }

        /// <summary>
        /// Replace calculation behaviors with the non-tranformed bas definitions
        /// so that they can safely be passed into the UIS intraday feature.
        /// </summary>
        /// <param name="behavior">The series behavior.</param>
        /// <param name="variableDictionarySwapList">Variables to replace in the series behavior.
        /// This is typically the flattend list of all the variables with the
        /// addition of computed fields that numbers that exceed the doc version
        /// and the variables of the special handled series that where converted
        /// into a tranformed series.</param>
        /// <returns>Updated `behavior` object</returns>
        public static SeriesBehavior GenerateBehaviorWithoutTransformation(
            SeriesBehavior behavior,
            IDictionary<string, string> variableDictionarySwapList)
        {
            Contract.Requires(behavior != null, "behavior != null");

            // Trim the behavior to excluude the Previous Close before safely downgrading it.
            var pv = new PreviousCloseFeature();
            // The fixed name only labels the registration in this throwaway feature; the
            // trimmed-off previous-close data is discarded and only the trimmed behavior is used.
            behavior = pv.RegisterAndTrimOffFeature("ICS Series", behavior);

            var dataSourceReferences = new List<DataSourceReference>();
            foreach (var dataSourceReference in behavior.DataSourceReferences)
            {
                // Only calculation sources are rewritten; every other source is passed through
                // unchanged, keeping the order of the references.
                var calcDefinition = dataSourceReference.DataSource.Definition as CalculationDataItemDefinition;
                if (calcDefinition != null)
                {
                    // Use the historical transformed definition, keeping the
                    // data item id of the calculation.
                    var definition = calcDefinition.Historical.TransformedDefinition.With(
                        id: calcDefinition.DataItemId);


                    // Update the data source to use the new data item definition.
                    var newSource = dataSourceReference.DataSource.With(definition);

                    // Update the data source reference with a new data source.
                    var newDataSourceReference = dataSourceReference.With(newSource);

                    dataSourceReferences.Add(newDataSourceReference);
                }
                else
                {
                    dataSourceReferences.Add(dataSourceReference);
                }
            }

            var backwardsCompatableBehavior = behavior.With(dataSources: dataSourceReferences);

            // This mutates the caller's dictionary, adding the special-handled series' variables
            // before resolving.
            SeriesTransformationsFeature.AddVariblesForSafeDowngradeOfSpecialHandledSeries(backwardsCompatableBehavior.Id,
                    variableDictionarySwapList);

            backwardsCompatableBehavior = ResolveSeriesBehaviorForBackwardsCompatablity(variableDictionarySwapList,
                                                                        backwardsCompatableBehavior);

            return backwardsCompatableBehavior;
        }

        /// <summary>
        /// Backwards compatability where we actually save some series. For example,
        /// series behavior with technical indicator technique.
        /// (Saved transposed series.)
        /// </summary>
        /// <param name="variablesToSwap">Dictionary of variables to swap.</param>
        /// <param name="seriesBehavior">Series behavior to update.</param>
        /// <returns>Returns updated series behavior.</returns>
        public static SeriesBehavior ResolveSeriesBehaviorForBackwardsCompatablity(
            IDictionary<string, string> variablesToSwap, SeriesBehavior seriesBehavior)
        {
            Contract.Requires(variablesToSwap != null, "variablesToSwap != null");
            Contract.Requires(seriesBehavior != null, "seriesBehavior != null");

            // Starts true so that a behavior with no indicator parameters counts as fully covered
            // and gets resolved.
            var isContainCond = true;

            // With nothing to swap the behavior is returned as the same instance, not a copy.
            if (variablesToSwap.Count == 0)
            {
                return seriesBehavior;
            }

            // check if all the variables are Technical Indicator technique
            foreach (var parameter in seriesBehavior.TechnicalParameter.TechnicalParameters)
            {
                // A single parameter missing from the swap list leaves the whole behavior
                // untouched; substitution is all or nothing.
                if (!variablesToSwap.Keys.Contains(parameter))
                {
                    isContainCond = false;
                    break;
                }
            }

            if (!isContainCond)
            {
                // there are Non-TI vars
                return seriesBehavior;
            }

            // The tree is built from the swap list so FqlUtils.ReplaceValues can look up every
            // variable in one pass over each string.
            var ternarySearchTree = new TernarySearchTree<string>(false, variablesToSwap);

            var dataSourceReferences = new List<DataSourceReference>();
            foreach (var dataSourceReference in seriesBehavior.DataSourceReferences)
            {
                IDataItemDefinition definition;

                switch (dataSourceReference.DataSource.Definition.DefinitionType)
                {
                    case DataItemDefinitionType.CalculationDataItemDefinition:
                        definition = GetResolvedCalculationDataItemDefinition(dataSourceReference.DataSource.Definition,
                            ternarySearchTree);
                        break;
                    case DataItemDefinitionType.CustomDataItemDefinition:
                        definition = GetResolvedYieldCurveSpreadDataItemDefinition(dataSourceReference.DataSource.Definition,
                            ternarySearchTree);
                        break;
                    case DataItemDefinitionType.DataItemDefinition:
                        definition = GetResolvedDataItemDefinition(dataSourceReference.DataSource.Definition,
                            ternarySearchTree);
                        break;
                    default:
                        // Any other definition type aborts the whole save or resolve with an
                        // exception rather than skipping that source.
                        throw new ArgumentException("Series Behavior Definition Type does not exist.");
                }
                // Axis labels get the same substitution as the FQL code, so labels match the
                // values they now show.
                var xLabel = FqlUtils.ReplaceValues(dataSourceReference.DataSource.ChartInfo.XLabel.Label, ternarySearchTree);
                var yLabel = FqlUtils.ReplaceValues(dataSourceReference.DataSource.ChartInfo.YLabel.Label, ternarySearchTree);

                // Only the label text changes; the fetchable flag is carried over from the
                // original label info.
                var xDataSourceLabelInfo = new DataSourceLabelInfo(xLabel,
                    dataSourceReference.DataSource.ChartInfo.XLabel.IsFqlFetchable);
                var yDataSourceLabelInfo = new DataSourceLabelInfo(yLabel,
                    dataSourceReference.DataSource.ChartInfo.YLabel.IsFqlFetchable);

                var chartInfo = dataSourceReference.DataSource.ChartInfo.With(xLabel: xDataSourceLabelInfo,
                                                                                yLabel: yDataSourceLabelInfo);

                var dataSource = dataSourceReference.DataSource.With(definition: definition,
                                                                    chartInfo: chartInfo);

                var newDataSource = dataSourceReference.With(dataSource: dataSource);
                dataSourceReferences.Add(newDataSource);
            }
            var backwardsCompatableBehavior = seriesBehavior.With(dataSources: dataSourceReferences);
            return backwardsCompatableBehavior;
        }

        /// <summary>
        /// Get data item definition and resolve it
        /// </summary>
        /// <param name="definition">Data item definition</param>
        /// <param name="ternarySearchTree">Ternary search tree</param>
        /// <returns>Data item definition</returns>
        private static IDataItemDefinition GetResolvedDataItemDefinition(
            IDataItemDefinition definition, TernarySearchTree<string> ternarySearchTree)
        {
            Contract.Requires(definition != null, "definition != null");
            Contract.Requires(ternarySearchTree != null, "ternarySearchTree != null");

            // The caller chose this method from DefinitionType Data, so the cast is expected to
            // succeed; a mismatched type would make dataDefinition null and throw below.
            var dataDefinition = definition as DataItemDefinition;

            var newXFqlDef = dataDefinition.FqlDataItem.X.With(fqlcode:
                FqlUtils.ReplaceValues(dataDefinition.FqlDataItem.X.FqlCode, ternarySearchTree));
            var newYFqlDef = dataDefinition.FqlDataItem.Y.With(fqlcode:
                FqlUtils.ReplaceValues(dataDefinition.FqlDataItem.Y.FqlCode, ternarySearchTree));
            var fqlDataItem = dataDefinition.FqlDataItem.With(x: newXFqlDef, y: newYFqlDef);

            // Parameters are cleared because, once variables are substituted into the FQL, the
            // definition no longer depends on them.
            return dataDefinition.With(fqlDataItem: fqlDataItem, technicalParameters: new List<string>());
        }

        /// <summary>
        /// Get yield curve spread data item definition and resolve it
        /// </summary>
        /// <param name="definition">Data item definition</param>
        /// <param name="ternarySearchTree">Ternary search tree</param>
        /// <returns>Data item definition</returns>
        private static IDataItemDefinition GetResolvedYieldCurveSpreadDataItemDefinition(
            IDataItemDefinition definition, TernarySearchTree<string> ternarySearchTree)
        {
            Contract.Requires(definition != null, "definition != null");
            Contract.Requires(ternarySearchTree != null, "ternarySearchTree != null");
            // Yield curve spread definitions carry no substitution; they are returned as they are,
            // so the tree is not used here.
            return definition as YieldCurveSpreadDataItemDefinition;
        }

        /// <summary>
        /// Get calculation data item definition and resolve it
        /// </summary>
        /// <param name="definition">Data item definition</param>
        /// <param name="ternarySearchTree">Ternary search tree</param>
        /// <returns>Data item definition</returns>
        private static IDataItemDefinition GetResolvedCalculationDataItemDefinition(
            IDataItemDefinition definition, TernarySearchTree<string> ternarySearchTree)
        {
            Contract.Requires(definition != null, "definition != null");
            Contract.Requires(ternarySearchTree != null, "ternarySearchTree != null");

            var calcDef = definition as CalculationDataItemDefinition;
            // Transformation, intraday and historical parts are each resolved, so no copy of the
            // calculation keeps unresolved variables.
            var newTransformation = GetResolvedTransformationDefinition(calcDef.Transformation, ternarySearchTree);
            var newIntradayDefinition = GetResolvedIntradayDefinition(calcDef.Intraday, ternarySearchTree);
            var newHistoricalDefinition = GetResolvedHistoricalDefinition(calcDef.Historical, ternarySearchTree);

            return calcDef.With(
                tran: newTransformation,
                intraday: newIntradayDefinition,
                historical: newHistoricalDefinition);
        }

        /// <summary>
        /// To resolve Transformation definition
        /// </summary>
        /// <param name="definition">Transformation definition</param>
        /// <param name="ternarySearchTree">Ternary search tree</param>
        /// <returns>Transformation definition</returns>
        private static TransformationDefinition GetResolvedTransformationDefinition(
            TransformationDefinition definition, TernarySearchTree<string> ternarySearchTree)
        {
            Contract.Requires(definition != null, "definition != null");
            Contract.Requires(ternarySearchTree != null, "ternarySearchTree != null");

            var newArguments = new Dictionary<string, string>();
            foreach (var argument in definition.Arguments)
            {
                var argumentVal = FqlUtils.ReplaceValues(argument.Value, ternarySearchTree);
                newArguments.Add(argument.Key, argumentVal);
            }

            // Dependents are cleared along with the substitution, since the arguments now hold
            // literal values.
            var newTransformationDefinition = definition.With(
                arguments: newArguments,
                techParams: new List<string>());

            return newTransformationDefinition;
        }

        /// <summary>
        /// To resolve intraday definition
        /// </summary>
        /// <param name="intraday">Intraday definition</param>
        /// <param name="ternarySearchTree">Ternary search tree</param>
        /// <returns>Intraday definition</returns>
        private static CalculationIntradayDefinition GetResolvedIntradayDefinition(
            CalculationIntradayDefinition intraday, TernarySearchTree<string> ternarySearchTree)
        {
            Contract.Requires(intraday != null, "intraday != null");
            Contract.Requires(ternarySearchTree != null, "ternarySearchTree != null");

            var newNonTransformedDefinitions = new List<KeyValuePair<string, DefinitionInfo>>();

            // Nested calculations recurse through GetResolvedCalculationDataItemDefinition;
            // entries of any other definition type are dropped from the list rather than kept.
            foreach (var definitionInfo in intraday.NonTransformedDefinitions)
            {
                switch (definitionInfo.Value.Definition.DefinitionType)
                {
                    case DataItemDefinitionType.CalculationDataItemDefinition:
                        var calcDef = GetResolvedCalculationDataItemDefinition(definitionInfo.Value.Definition,
                            ternarySearchTree);
                        newNonTransformedDefinitions.Add(new KeyValuePair<string, DefinitionInfo>(
                            definitionInfo.Key, definitionInfo.Value.With(def: calcDef)));
                        break;
                    case DataItemDefinitionType.CustomDataItemDefinition:
                        var yieldCurveSpreadDef = GetResolvedYieldCurveSpreadDataItemDefinition(definitionInfo.Value.Definition,
                            ternarySearchTree);
                        newNonTransformedDefinitions.Add(new KeyValuePair<string, DefinitionInfo>(
                            definitionInfo.Key, definitionInfo.Value.With(def: yieldCurveSpreadDef)));
                        break;
                    case DataItemDefinitionType.DataItemDefinition:
                        var definition = GetResolvedDataItemDefinition(definitionInfo.Value.Definition,
                            ternarySearchTree);
                        newNonTransformedDefinitions.Add(new KeyValuePair<string, DefinitionInfo>(
                            definitionInfo.Key, definitionInfo.Value.With(def: definition)));
                        break;
                }
            }

            var newIntradayDefinition = intraday.With(nonTransDefs: newNonTransformedDefinitions);

            return newIntradayDefinition;
        }

        /// <summary>
        /// To resolve historical definition
        /// </summary>
        /// <param name="historical">Historical definition</param>
        /// <param name="ternarySearchTree">Ternary search tree</param>
        /// <returns>Historical definition</returns>
        private static CalculationHistoricalDefinition GetResolvedHistoricalDefinition(
            CalculationHistoricalDefinition historical, TernarySearchTree<string> ternarySearchTree)
        {
            Contract.Requires(historical != null, "historical != null");
            Contract.Requires(ternarySearchTree != null, "ternarySearchTree != null");

            // The transformed definition is cast back to DataItemDefinition because the historical
            // definition stores that concrete type.
            var newTransformedDefinition =
                (DataItemDefinition)GetResolvedDataItemDefinition(historical.TransformedDefinition, ternarySearchTree);

            var newNonTransformedDefinitions = new List<KeyValuePair<string, DefinitionInfo>>();
            // Same rules as the intraday list: nested calculations recurse and unknown definition
            // types are dropped.
            foreach (var definitionInfo in historical.NonTransformedDefinitions)
            {
                switch (definitionInfo.Value.Definition.DefinitionType)
                {
                    case DataItemDefinitionType.CalculationDataItemDefinition:
                        var calcDef = GetResolvedCalculationDataItemDefinition(definitionInfo.Value.Definition,
                            ternarySearchTree);
                        newNonTransformedDefinitions.Add(new KeyValuePair<string, DefinitionInfo>(
                            definitionInfo.Key, definitionInfo.Value.With(def: calcDef)));
                        break;
                    case DataItemDefinitionType.CustomDataItemDefinition:
                        var yieldCurveSpreadDef = GetResolvedYieldCurveSpreadDataItemDefinition(definitionInfo.Value.Definition,
                            ternarySearchTree);
                        newNonTransformedDefinitions.Add(new KeyValuePair<string, DefinitionInfo>(
                            definitionInfo.Key, definitionInfo.Value.With(def: yieldCurveSpreadDef)));
                        break;
                    case DataItemDefinitionType.DataItemDefinition:
                        var definition = GetResolvedDataItemDefinition(definitionInfo.Value.Definition,
                            ternarySearchTree);
                        newNonTransformedDefinitions.Add(new KeyValuePair<string, DefinitionInfo>(
                            definitionInfo.Key, definitionInfo.Value.With(def: definition)));
                        break;
                }
            }

            var newHistoricalDefinition = historical.With(
                tranedDef: newTransformedDefinition,
                nonTranedDefs: newNonTransformedDefinitions);

            return newHistoricalDefinition;
        }

        /// <summary>
        /// Deserialize series behaviors.
        /// </summary>
        /// <param name="seriesInfoMap">Map of series name to (empty) series informationdata.</param>
        /// <param name="featureCollection">Chart's serialization feature collection.</param>
        public static void ChartSeriesBehaviorsDeserializationHelper(
            IDictionary<string, SeriesInfo> seriesInfoMap,
            ChartingFeatureCollection featureCollection)
        {
            Contract.Requires(seriesInfoMap != null, "seriesInfoMap != null");
            Contract.Requires(featureCollection != null, "featureCollection != null");

            // The keys are copied first because the loop replaces entries in seriesInfoMap, which
            // would otherwise break enumeration.
            var seriesNames = new List<string>(seriesInfoMap.Keys);

            // Extract series behavior information.
            var seriesBehaviorFeature = GetSeriesBehaviorFeature(featureCollection);

            // Extract compositing strategies
            var previousCloseFeature = GetPreviousCloseFeature(featureCollection);

            foreach (var seriesName in seriesNames)
            {
                SeriesBehavior seriesBehavior;
                // Series missing from the saved feature, for example from files written without
                // it, keep the behavior they already had in the map.
                if (!seriesBehaviorFeature.TryGetSeriesBehavior(seriesName, out seriesBehavior))
                {
                    seriesBehavior = seriesInfoMap[seriesName].Behavior;
                }

                // Previous close is reapplied after the behavior is chosen, in reverse of the save
                // order, which stripped it first.
                seriesBehavior = previousCloseFeature.ApplyFeature(seriesName, seriesBehavior);

                seriesInfoMap[seriesName] = new SeriesInfo(seriesBehavior);
            }

        }

        /// <summary>
        /// Find the series behavior feature in the featureCollection.
        /// </summary>
        /// <param name="featureCollection">The feature collection.</param>
        /// <returns>Series behavior feature is found; otherwise, an empty one.</returns>
        private static SeriesBehaviorsFeature GetSeriesBehaviorFeature(ChartingFeatureCollection featureCollection)
        {
            Contract.Requires(featureCollection != null, "featureCollection != null");

            // A missing feature yields an empty one, so loading older files works without a null
            // check in the caller.
            var seriesBehaviorFeature = featureCollection.GetFeature<SeriesBehaviorsFeature>(SeriesBehaviorsFeature.Descriptor.FeatureIdentifier);
            SeriesBehaviorsFeature seriesBehaviorFeatureData;
            if (seriesBehaviorFeature != null)
            {
                seriesBehaviorFeatureData = seriesBehaviorFeature.GetFeature();
            }
            else
            {
                // There is no feature, so initialize with an empty feature.
                seriesBehaviorFeatureData = new SeriesBehaviorsFeature();
            }
            return seriesBehaviorFeatureData;
        }

        /// <summary>
        /// Find the Previous Close feature in the featureCollection.
        /// We default to an compositor which will return the bin
        /// when no Previous Close was previously serialized for a given series.
        /// </summary>
        /// <param name="featureCollection">The feature collection.</param>
        /// <returns>Series behavior feature is found; otherwise, an empty one.</returns>
        private static PreviousCloseFeature GetPreviousCloseFeature(ChartingFeatureCollection featureCollection)
        {
            Contract.Requires(featureCollection != null, "featureCollection != null");

            // An empty feature applies nothing, so series with no saved previous close keep their
            // behavior unchanged.
            var pvFeaturePackaging = featureCollection.GetFeature<PreviousCloseFeature>(PreviousCloseFeature.Descriptor.FeatureIdentifier);
            PreviousCloseFeature retVal;
            if (pvFeaturePackaging != null)
            {
                retVal = pvFeaturePackaging.GetFeature();
            }
            else
            {
                // There is no feature, so initialize with an empty feature.
                retVal = new PreviousCloseFeature();
            }
            return retVal;
        }
    }
}
