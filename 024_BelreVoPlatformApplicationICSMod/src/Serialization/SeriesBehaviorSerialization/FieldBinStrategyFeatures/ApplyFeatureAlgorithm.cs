using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

namespace BelreVo.Platform.Application.ICS.Model.Serialization.SeriesBehaviorSerialization.FieldBinStrategyFeatures
{   /// <summary>
    /// This class processes the <see cref="SeriesBehavior"/> of an <see cref="FeatureModality.Intraday"/> enabled 
    /// series and changes its members to make it support the given <see cref="IChartingFeature"/>. The variables returned 
    /// are valid and the IChartingFeatureData corresponding to the feature was applied to the <see cref="DataSourceReference"/>
    /// lying in specific places in the series prior to RTI configuration.
    /// Information about the location of such <see cref="DataSourceReference"/> must be available.
    /// </summary>
    internal class ApplyFeatureAlgorithm
    {
        public readonly List<DataSourceReference> NewDataSources; ///<summary> Resulting data sources with feature on </summary>
        private readonly DataSourceLocationCollection _locations; ///<summary> Indices of the data sources that need alteration </summary>
        private readonly Dictionary<string, DataItemDefinition> _didsContainFeature; ///<summary> Already processed <see cref="DataItemDefinition"/></summary>
        private readonly SeriesBehavior _originalSeriesBehavior; ///<summary> The original <see cref="SeriesBehavior"/> as serialized in session</summary>
        private readonly ApplyFeatureHandler<RealTimeDataItemDefinition> _applyToRealTime; ///<summary> Method to add feature to rt definition </summary>
        private readonly ApplyFeatureHandler<TimeSalesDataItemDefinition> _applyToTimeSales; ///<summary> Method to add feature to ts definition </summary>

        /// <summary>
        /// Constructor containing  methods to apply the feature over rt or ts definition
        /// </summary>
        /// <param name="originalSb">Original series behavior</param>
        /// <param name="locations">Locations of data sources in the <see cref="SeriesBehavior.DataSourceReferences"/> that have to be altered</param>
        /// <param name="applyRt">Method to apply feature on rt definitoin</param>
        /// <param name="applyTs">Method to apply feature on ts definition</param>
        public ApplyFeatureAlgorithm(SeriesBehavior originalSb,
                                     DataSourceLocationCollection locations,
                                     ApplyFeatureHandler<RealTimeDataItemDefinition> applyRt,
                                     ApplyFeatureHandler<TimeSalesDataItemDefinition> applyTs)
        {
            Contract.Requires(originalSb != null);

            // Locations are not checked for null here; ToDataItemDefinition reads them for every
            // plain DataItemDefinition it meets, so a null collection fails there rather than
            // here.
            _locations = locations;
            _originalSeriesBehavior = originalSb;

            _applyToRealTime = applyRt;
            _applyToTimeSales = applyTs;

            // Capacity matches the source count because ApplyFeatures adds exactly one entry per
            // original reference, keeping positions aligned with the original list.
            NewDataSources = new List<DataSourceReference>(originalSb.DataSourceReferences.Count());
            _didsContainFeature = new Dictionary<string, DataItemDefinition>();

            // All work happens in the constructor, so NewDataSources is complete as soon as the
            // object exists and is never refilled.
            ApplyFeatures();
        }

        /// <summary>
        /// Processes the series behavior to enable the feature
        /// </summary>
        private void ApplyFeatures()
        {
            // Order is preserved: each reference yields one output, either rebuilt or the original
            // instance, so indices still match the recorded series.
            foreach (var dataSourceRef in _originalSeriesBehavior.DataSourceReferences)
            {
                var cindDef = dataSourceRef;
                var iddfi = dataSourceRef.DataSource.Definition;
                // The same variable is passed in and received as out; when the call returns false
                // the out value equals the input, so the reference is left as it was.
                if (ToIDataItemDefinition(iddfi, out iddfi))
                {
                    cindDef = dataSourceRef.With(dataSourceRef.DataSource.With(iddfi));
                }

                NewDataSources.Add(cindDef);
            }
        }

        /// <summary>
        /// Applies feature if possible to the <see cref="DataSourceReference"/>
        /// </summary>
        /// <param name="idid"><see cref="IDataItemDefinition"/>the definition to which the feature was applied</param>
        /// <param name="newidid">modified <see cref="IDataItemDefinition"/></param>
        /// <returns><c>true</c> if the feature was succesfully applied <c>false</c> otherwise</returns>
        private bool ToIDataItemDefinition(IDataItemDefinition idid, out IDataItemDefinition newidid)
        {
            Contract.Requires(idid != null);

            newidid = idid;

            if (idid is DataItemDefinition)
            {
                var did = idid as DataItemDefinition;
                // A definition id already processed reuses the first rebuilt instance, so several
                // references to the same id share one result and the feature is not applied twice.
                if (_didsContainFeature.TryGetValue(did.DataItemId, out DataItemDefinition existingDid))
                {
                    newidid = existingDid;
                    return true;
                }

                // Only plain definitions are cached by id; calculation definitions are rebuilt
                // every time they are met.
                if (ToDataItemDefinition(did, out DataItemDefinition newdid))
                {
                    newidid = newdid;
                    _didsContainFeature.Add(did.DataItemId, newdid);
                    return true;
                }
            }
            else if (idid is CalculationDataItemDefinition)
            {
                var cdid = idid as CalculationDataItemDefinition;
                if (ToCalculationDataItemDefinition(cdid, out CalculationDataItemDefinition newcdid))
                {
                    newidid = newcdid;
                    return true;
                }
            }

            // Any other definition type, or one with no recorded location, comes back unchanged
            // with false.
            return false;
        }

        /// <summary>
        /// Applies feature to the <see cref="DataItemDefinition"/>
        /// </summary>
        /// <param name="did">the definition to which the feature was applied</param>
        /// <param name="newdid">modified <see cref="DataItemDefinition"/></param>
        /// <returns><c>true</c> if the feature was succesfully applied <c>false</c> otherwise</returns>
        private bool ToDataItemDefinition(DataItemDefinition did, out DataItemDefinition newdid)
        {
            Contract.Requires(did != null);

            newdid = did;

            // An id with no recorded positions means the feature was never stripped from it, so
            // nothing is restored.
            if (!_locations.DataSourcePositions.TryGetValue(did.DataItemId, out DataSourceLocation locations))
            {
                return false;
            }

            // Each location rebuilds from newdid rather than did, so several locations on one id
            // accumulate, for example a real-time Y and an intraday X both end up changed.
            foreach (var loc in locations.Locations)
            {
                if (loc.Mode == Mode.Intraday)
                {
                    RealTimeDataItemDefinitions rtDef = newdid.RealTimeDataItem;
                    if (loc.Dimension == Dimensions.X)
                    {
                        rtDef = rtDef.With(_applyToRealTime.Invoke(rtDef.X));
                    }
                    else if (loc.Dimension == Dimensions.Y)
                    {
                        rtDef = rtDef.With(null, _applyToRealTime.Invoke(rtDef.Y));
                    }

                    // Null arguments to With appear to mean keep the current value, so only the
                    // real-time part is replaced.
                    newdid = newdid.With(null, null, rtDef);
                }
                else if (loc.Mode == Mode.Intraday)
                {
                    IntradayDataItemDefinitions inDef = newdid.IntradayDataItem;
                    if (loc.Dimension == Dimensions.X)
                    {
                        inDef = inDef.With(ToIntradayDefinition(inDef.X, loc.Component));
                    }
                    else if (loc.Dimension == Dimensions.Y)
                    {
                        inDef = inDef.With(null, ToIntradayDefinition(inDef.Y, loc.Component));
                    }

                    newdid = newdid.With(null, null, null, inDef);
                }
            }

            // True is returned once the id has recorded positions, even if no location matched a
            // known mode or dimension.
            return true;
        }

        /// <summary>
        /// Applies feature to the <see cref="CalculationDataItemDefinition"/>
        /// </summary>
        /// <param name="cdid">the definition to which the feature was applied</param>
        /// <param name="newcdid">modified <see cref="CalculationDataItemDefinition"/></param>
        /// <returns><c>true</c> if the feature was succesfully applied <c>false</c> otherwise</returns>
        private bool ToCalculationDataItemDefinition(CalculationDataItemDefinition cdid, out CalculationDataItemDefinition newcdid)
        {
            Contract.Requires(cdid != null);

            newcdid = cdid;

            bool result = false;

            // Changes chain on newCdibh and newcdid so the transformed and non-transformed updates
            // both survive in the final definition.
            CalculationHistoricalDefinition newCdibh = newcdid.Historical;
            if (ToDataItemDefinition(cdid.Historical.TransformedDefinition, out DataItemDefinition newdid))
            {
                newCdibh = newCdibh.With(newdid);
                newcdid = newcdid.With(null, null, null, null, newCdibh);
                result = true;
            }

            // The rebuilt dictionary is used only when at least one entry changed; otherwise the
            // historical part keeps its original collection.
            if (ToCollectionOfIDataItemDefinition(cdid.Historical.NonTransformedDefinitions, out Dictionary<string, DefinitionInfo> temp))
            {
                newCdibh = newCdibh.With(null, temp);
                newcdid = newcdid.With(null, null, null, null, newCdibh);
                result = true;
            }

            CalculationIntradayDefinition newCdi = newcdid.Intraday;
            // The same temp variable is reused; it is overwritten here, so the historical result
            // above is already stored before this call.
            if (ToCollectionOfIDataItemDefinition(cdid.Intraday.NonTransformedDefinitions, out temp))
            {
                newCdi = newCdi.With(temp);
                newcdid = newcdid.With(null, null, null, newCdi);
                result = true;
            }

            // True if any of the three parts was changed; the result is false only when none of
            // them was.
            return result;
        }

        /// <summary>
        /// Applies feature to a collection of <see cref="IDataItemDefinition"/>
        /// </summary>
        /// <param name="col">collection to be modified</param>
        /// <param name="newCol">new collection resulting</param>
        /// <returns><c>true</c> if the feature was succesfully applied <c>false</c> otherwise</returns>
        private bool ToCollectionOfIDataItemDefinition(IEnumerable<KeyValuePair<string, DefinitionInfo>> col, out Dictionary<string, DefinitionInfo> newCol)
        {
            Contract.Requires(col != null);

            // Every entry is copied, changed or not, so the new dictionary has exactly the keys of
            // the source and may replace it whole.
            newCol = new Dictionary<string, DefinitionInfo>();

            var result = false;
            foreach (var pair in col)
            {
                string nonTransformedDefKey = pair.Key;
                DefinitionInfo nonTransformedDefValue = pair.Value;
                IDataItemDefinition nonTransformedDef = nonTransformedDefValue.Definition;

                // Recursion through ToIDataItemDefinition lets nested calculation definitions be
                // handled and plain ones share the id cache.
                if (ToIDataItemDefinition(nonTransformedDef, out IDataItemDefinition newTransformedDef))
                {
                    newCol.Add(nonTransformedDefKey, nonTransformedDefValue.With(newTransformedDef));
                    result = true;
                }
                else
                {
                    newCol.Add(nonTransformedDefKey, nonTransformedDefValue);
                }
            }

            return result;
        }

        /// <summary>
        /// Apllies feature to an <see cref="IntradayDataItemDefinition"/>
        /// </summary>
        /// <param name="inDef">definition to be modified</param>
        /// <param name="comp"> whether the feature applies to time-sales or realtime component</param>
        /// <returns>the modified <see cref="IntradayDataItemDefinition"/></returns>
        private IntradayDataItemDefinition ToIntradayDefinition(IntradayDataItemDefinition inDef, Components comp)
        {
            var retVal = inDef;
            // A component other than RealTime or TimeSales returns the definition unchanged.
            if (comp == Components.RealTime)
            {
                retVal = retVal.With(null, _applyToRealTime.Invoke(retVal.RealTimeDataItem));
            }
            else if (comp == Components.TimeSales)
            {
                retVal = retVal.With(_applyToTimeSales.Invoke(retVal.TimeSalesDataItem));
            }

            return retVal;
        }
    }
}
