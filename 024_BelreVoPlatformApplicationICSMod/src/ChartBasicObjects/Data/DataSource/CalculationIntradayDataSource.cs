/*
 * Intraday calculation source with no calculated child: the published series is always the
 * transformation of the non-transformed children. ProcessUpdate replaces the whole series.
 * Real-time changes go through the base OnChildrenDataChanged.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    public class CalculationIntradayDataSource : CalculationDataSource
    {
        #region constructor
        public CalculationIntradayDataSource(CalculationIntradayDefinition def, TransformationDefinition transformationDef, FrequencySetting calculationFrequency, DataTypes types,
            ICS_State state, bool isTransformable)
            : base(def, transformationDef, calculationFrequency, types, state, isTransformable)
        {
            Contract.Requires(def != null);

            var changedDataTypes = types;

            // An integer X type becomes Float and Y is kept, so (Int, Y) becomes (Float, Y); this
            // replaces the Types the base stored.
            if (types.X == DataType.Int)
            {
                changedDataTypes = new DataTypes(DataType.Float, types.Y);
            }
            Types = changedDataTypes;
        }
        #endregion

        #region interface

        #region request

        public override void RequestUpdate(DataRequestGroup group, DataSourceParameter para)
        {
            Contract.Requires(group != null);
            Contract.Requires(para != null);

            CreateNewInternalDataCache();

            // The tick flag is taken from the caller's frequency, before any CalculationFrequency
            // override.
            var isTickData = para.Frequency.IsTickFrequency();

            // Created before the children are requested, so change events raised during the
            // request already find a transformation.
            Transformation = TransformationFactory.CreateTransformation(TransformationDef, _services, para.ColorParams, para.Variables, isTickData);

            var updatedParams = para;

            if (CalculationFrequency != FrequencySetting.Blank)
            {
                updatedParams = para.With(freq: CalculationFrequency);
            }

            foreach (var nonTransformedChild in NonTransformedDataChildren.Values)
            {
                nonTransformedChild.DataChild.RequestUpdate(false, group, updatedParams);
            }
        }

        public override void ProcessUpdate(DataRequestGroup group)
        {
            Contract.Requires(group != null);

            // Each child's full current point set overwrites its slot in the freshly reset cache.
            foreach (var pair in NonTransformedDataChildren)
            {
                var child = pair.Value.DataChild;
                var key = pair.Key;

                child.ProcessUpdate(false, group);

                // update the cached data points
                CachedNonTransformedDataPoints.AddDataPoints(key, child.GetScaledDataPoints());

            }

            Dictionary<string, DataPoint[]> dataPointsToTransform;
            // Nothing is published when the cache has no point set to return.
            if (!CachedNonTransformedDataPoints.TryGetDataPoints(out dataPointsToTransform)) return;

            var transformedDataPoints = Transformation.TransformRT(dataPointsToTransform);

            RaiseDataSourceUpdated(this, new DataSourceUpdatedEventArgs(DataSourceUpdatedType.ReplaceAll, Types, transformedDataPoints));
        }

        #endregion

        #endregion
    }
}
