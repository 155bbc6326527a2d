/*
 * Walks every data source reference of a series behavior and builds a parallel list of references.
 * In that list, each data item definition has its real-time and time-sales items passed through
 * the two supplied handlers, which report true and a replacement when they change one. For every
 * data item id that changed, it records which mode, dimension and component slots were affected.
 * All work runs from the constructor, so Locations and NewDataSources are complete once
 * construction returns. Calculation definitions are unwrapped into their historical and intraday
 * parts, and their nested collections recurse back through the same dispatcher.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Diag = System.Diagnostics;

using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

namespace BelreVo.Platform.Application.ICS.Model.Serialization.SeriesBehaviorSerialization.FieldBinStrategyFeatures
{
    /// <summary>
    /// This class does both parts of the algorithm: Register the data field
    /// position into a DataSourceLocationCollection and remove them from the VDS.
    /// </summary>
    internal class RegisterFeaturePositionAlgorithm
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RegisterFeaturePositionAlgorithm"/> class.
        /// </summary>
        /// <param name="originalSb">The original (full access) series behavior</param>
        /// <param name="removeRt">A function to remove fields from the real-time vds</param>
        /// <param name="removeTs">A function to remove fields from the time-sales vds</param>
        public RegisterFeaturePositionAlgorithm(SeriesBehavior originalSb, RemoveFeatureIfPresentHandler<RealTimeDataItemDefinition> removeRt, RemoveFeatureIfPresentHandler<TimeSalesDataItemDefinition> removeTs)
        {
            Diag.Contracts.Contract.Requires(originalSb != null, "originalSb != null");
            this.Locations = new DataSourceLocationCollection(new Dictionary<string, DataSourceLocation>());
            this._originalSeriesBehavior = originalSb;
            this._removeFromRealTime = removeRt;
            this._removeFromTimeSales = removeTs;
            // The capacity matches the reference count because exactly one entry, original or
            // rebuilt, is added per reference.
            this.NewDataSources = new List<DataSourceReference>(originalSb.DataSourceReferences.Count());
            this._didsContainFeature = new Dictionary<string, DataItemDefinition>();
            // The walk runs last because it uses Locations, NewDataSources, both handlers and the
            // cache assigned above.
            this.RegisterAndTrimOffFeature();
        }

        /// <summary>
        /// The locations where data items have resided.
        /// </summary>
        public readonly DataSourceLocationCollection Locations;

        /// <summary>
        /// The data source references but with non-symbology fields trimmed off.
        /// </summary>
        public readonly List<DataSourceReference> NewDataSources;

        /// <summary>
        /// This cache holds rebuilt plain definitions keyed by DataItemId. Only trimmed definitions
        /// are stored, so an id whose definition was left unchanged is checked again each time it
        /// appears.
        /// </summary>
        private readonly Dictionary<string, DataItemDefinition> _didsContainFeature;
        private readonly SeriesBehavior _originalSeriesBehavior;
        private readonly RemoveFeatureIfPresentHandler<RealTimeDataItemDefinition> _removeFromRealTime;
        private readonly RemoveFeatureIfPresentHandler<TimeSalesDataItemDefinition> _removeFromTimeSales;

        private void RegisterAndTrimOffFeature()
        {
            // NewDataSources keeps the same order as the original references.
            foreach (DataSourceReference dsr in this._originalSeriesBehavior.DataSourceReferences)
            {
                IDataItemDefinition idid = dsr.DataSource.Definition;
                IDataItemDefinition newIdid;
                bool modified = this.FromIDataItemDefinition(idid, out newIdid);
                if (modified)
                {
                    // Only modified references are rebuilt: first the descriptor with the new
                    // definition, then the reference with that descriptor. Unchanged references
                    // are added as they are.
                    DataSourceDescriptor newDs = dsr.DataSource.With(newIdid);
                    DataSourceReference newDsr = dsr.With(newDs);
                    this.NewDataSources.Add(newDsr);
                }
                else
                {
                    this.NewDataSources.Add(dsr);
                }
            }
        }

        private bool FromIDataItemDefinition(IDataItemDefinition idid, out IDataItemDefinition newidid)
        {
            Diag.Contracts.Contract.Requires(idid != null, "idid != null");
            // The input is the default result, so callers get the original definition whenever
            // false is returned.
            newidid = idid;
            if (idid is DataItemDefinition)
            {
                DataItemDefinition did = idid as DataItemDefinition;
                // A cache hit reuses the definition trimmed the first time this id was seen,
                // without calling the handlers or touching Locations again.
                if (this._didsContainFeature.TryGetValue(did.DataItemId, out DataItemDefinition newDid))
                {
                    newidid = newDid;
                    return true;
                }
                else
                {
                    bool modified = FromDataItemDefinition(did, out newDid);
                    if (modified)
                    {
                        newidid = newDid;
                        this._didsContainFeature.Add(did.DataItemId, newDid);
                        return true;
                    }
                    else
                        return false;
                }
            }
            else if (idid is CalculationDataItemDefinition)
            {
                CalculationDataItemDefinition cdid = idid as CalculationDataItemDefinition;
                bool modified = this.FromCalculationDataItemDefinition(cdid, out CalculationDataItemDefinition newCdid);
                if (modified)
                {
                    newidid = newCdid;
                    return true;
                }
                else
                    return false;
            }
            else
                return false;
        }

        private bool FromDataItemDefinition(DataItemDefinition did, out DataItemDefinition newdid)
        {
            Diag.Contracts.Contract.Requires(did != null, "did != null");
            newdid = did;
            bool hasTrimmed = false;
            // An existing location entry for the id is extended; otherwise a new empty one is
            // used. The entry is written back only when something was trimmed, so ids with no
            // removals get no entry.
            if (!this.Locations.DataSourcePositions.TryGetValue(did.DataItemId, out DataSourceLocation pos))
                pos = new DataSourceLocation(new HashSet<Location>());
            bool rthasTrimmed = this.FromRealTimeDefinitions(did.RealTimeDataItem, pos, out RealTimeDataItemDefinitions newRtDefs);
            // The real-time and intraday replacements are both applied to the accumulated newdid,
            // so the second keeps the first. Example: if real-time X and intraday Y's time-sales
            // item are both trimmed, pos gets Historical/X/RealTime and Intraday/Y/TimeSales, and
            // the result carries both replacements.
            if (rthasTrimmed)
            {
                newdid = newdid.With(realTimeDataItem: newRtDefs);
                hasTrimmed = true;
            }
            if (this.FromIntradayDefinitions(did.IntradayDataItem, pos, out IntradayDataItemDefinitions newInDefs))
            {
                newdid = newdid.With(intradayDataItem: newInDefs);
                hasTrimmed = true;
            }
            if (hasTrimmed)
            {
                this.Locations.DataSourcePositions[did.DataItemId] = pos;
            }
            return hasTrimmed;
        }

        private bool FromCalculationDataItemDefinition(CalculationDataItemDefinition cdid, out CalculationDataItemDefinition newcdid)
        {
            Diag.Contracts.Contract.Requires(cdid != null, "cdid != null");
            newcdid = cdid;
            bool hasTrimmed = false;
            // newHid starts from the current historical part. The transformed and non-transformed
            // changes are applied to it in turn, and newcdid is reset after each one, so a later
            // change keeps an earlier one.
            CalculationHistoricalDefinition newHid = newcdid.Historical;
            // This calls FromDataItemDefinition directly rather than the dispatcher. The
            // transformed definition is therefore neither looked up in nor stored in the cache,
            // but its locations are still recorded under its own id.
            if (this.FromDataItemDefinition(cdid.Historical.TransformedDefinition, out DataItemDefinition newTh))
            {
                newHid = newHid.With(tranedDef: newTh);
                newcdid = newcdid.With(historical: newHid);
                hasTrimmed = true;
            }
            // The out dictionary is a full copy of the collection, but it is used only when at
            // least one entry changed.
            if (this.FromCollectionOfIDataItemDefinition(cdid.Historical.NonTransformedDefinitions, out Dictionary <string, DefinitionInfo> newNtHid))
            {
                newHid = newHid.With(nonTranedDefs: newNtHid);
                newcdid = newcdid.With(historical: newHid);
                hasTrimmed = true;
            }
            // The intraday part is handled the same way but has only a non-transformed collection.
            CalculationIntradayDefinition newIid = newcdid.Intraday;
            if (this.FromCollectionOfIDataItemDefinition(cdid.Intraday.NonTransformedDefinitions, out Dictionary<string, DefinitionInfo> newNtIid))
            {
                newIid = newIid.With(newNtIid);
                newcdid = newcdid.With(intraday: newIid);
                hasTrimmed = true;
            }
            return hasTrimmed;
        }

        private bool FromCollectionOfIDataItemDefinition(IEnumerable<KeyValuePair<string, DefinitionInfo>> col, out Dictionary<string, DefinitionInfo> newCol)
        {
            Diag.Contracts.Contract.Requires(col != null, "col != null");
            // Every entry is copied under its original key, changed or not, so the new collection
            // can replace the old one whole.
            newCol = new Dictionary<string, DefinitionInfo>();
            bool hasTrimmed = false;
            foreach (KeyValuePair<string, DefinitionInfo> item in col)
            {
                string name = item.Key;
                DefinitionInfo di = item.Value;
                IDataItemDefinition idid = di.Definition;
                // Each entry goes back through FromIDataItemDefinition, so nested calculations
                // recurse and plain definitions use the cache.
                if (this.FromIDataItemDefinition(idid, out IDataItemDefinition newIdid))
                {
                    newCol.Add(name, di.With(newIdid));
                    hasTrimmed = true;
                }
                else
                {
                    newCol.Add(name, di);
                }
            }
            return hasTrimmed;
        }

        private bool FromRealTimeDefinitions(RealTimeDataItemDefinitions rtDefs, DataSourceLocation pos, out RealTimeDataItemDefinitions newRtDefs)
        {
            Diag.Contracts.Contract.Requires(rtDefs != null, "rtDefs != null");
            Diag.Contracts.Contract.Requires(pos != null, "pos != null");
            newRtDefs = rtDefs;
            bool hasTrimmed = false;
            // The real-time X and Y items are checked separately. Each success replaces that item
            // and records a Historical location for its dimension with the RealTime component.
            if (this._removeFromRealTime(rtDefs.X, out RealTimeDataItemDefinition newDef))
            {
                newRtDefs = newRtDefs.With(x: newDef);
                pos.Locations.Add(new Location(Mode.Historical, Dimensions.X, Components.RealTime));
                hasTrimmed = true;
            }
            if (this._removeFromRealTime(rtDefs.Y, out RealTimeDataItemDefinition newDef2))
            {
                newRtDefs = newRtDefs.With(y: newDef2);
                pos.Locations.Add(new Location(Mode.Historical, Dimensions.Y, Components.RealTime));
                hasTrimmed = true;
            }
            return hasTrimmed;
        }

        private bool FromIntradayDefinitions(IntradayDataItemDefinitions inDefs, DataSourceLocation pos, out IntradayDataItemDefinitions newInDefs)
        {
            Diag.Contracts.Contract.Requires(inDefs != null, "inDefs != null");
            Diag.Contracts.Contract.Requires(pos != null, "pos != null");
            newInDefs = inDefs;
            bool hasTrimmed = false;
            // The dimension is passed down so the recorded intraday locations name X or Y.
            if (this.FromIntradayDefinition(inDefs.X, pos, Dimensions.X, out IntradayDataItemDefinition newDef))
            {
                newInDefs = newInDefs.With(x: newDef);
                hasTrimmed = true;
            }
            if (this.FromIntradayDefinition(inDefs.Y, pos, Dimensions.Y, out IntradayDataItemDefinition newDef2))
            {
                newInDefs = newInDefs.With(y: newDef2);
                hasTrimmed = true;
            }
            return hasTrimmed;
        }

        private bool FromIntradayDefinition(IntradayDataItemDefinition inDef, DataSourceLocation pos, Dimensions dim, out IntradayDataItemDefinition newInDef)
        {
            Diag.Contracts.Contract.Requires(inDef != null, "inDef != null");
            Diag.Contracts.Contract.Requires(pos != null, "pos != null");
            newInDef = inDef;
            bool hasTrimmed = false;
            // An intraday definition can lose its real-time item, through the real-time handler,
            // and its time-sales item, through the time-sales handler. Each success adds an
            // Intraday location for the given dimension with the matching component.
            if (this._removeFromRealTime(inDef.RealTimeDataItem, out RealTimeDataItemDefinition newRt))
            {
                newInDef = newInDef.With(rt: newRt);
                pos.Locations.Add(new Location(Mode.Intraday, dim, Components.RealTime));
                hasTrimmed = true;
            }
            if (this._removeFromTimeSales(inDef.TimeSalesDataItem, out TimeSalesDataItemDefinition newTs))
            {
                newInDef = newInDef.With(ts: newTs);
                pos.Locations.Add(new Location(Mode.Intraday, dim, Components.TimeSales));
                hasTrimmed = true;
            }
            return hasTrimmed;
        }
    }
}
