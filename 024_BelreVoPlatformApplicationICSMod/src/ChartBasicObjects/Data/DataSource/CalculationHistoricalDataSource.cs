/*
 * Historical calculation source. The published series comes from a separate calculated child built
 * from TransformedDefinition, while the non-transformed children are requested with an earlier
 * start date so the transformation has back history. ProcessUpdate publishes the calculated
 * child's points as ReplaceAll, then feeds the non-transformed children through the cache and
 * transformation without using that result. The calculated child's FQL events are forwarded
 * through this object's own events.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
using TransformationDefinition = BelreVo.Platform.Application.ICS.Model.DataDefinition.TransformationDefinition;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    public class CalculationHistoricalDataSource : CalculationDataSource
    {
        #region Fields

        /// <summary>
        /// Not stored in NonTransformedDataChildren, so each override handles it first and then
        /// calls the base method for the other children.
        /// </summary>
        private readonly IIcsData _calculatedDataChild;

        public event EventHandler<TransformationAppliedFqlUpdatedEventArgs> TransformationAppliedFqlItemUpdated;

        public event EventHandler<SubstitutedFqlUpdatedEventArgs> SubstitutedFqlItemUpdated;

        #endregion

        #region Constructor
        public CalculationHistoricalDataSource(CalculationHistoricalDefinition def, TransformationDefinition transformationDef, FrequencySetting calculationFrequency, DataTypes types,
                    ICS_State state, bool isTransformable)
            : base(def, transformationDef, calculationFrequency, types, state, isTransformable)
        {
            Contract.Requires(def != null);

            // Built after the base constructor has already created and subscribed the
            // non-transformed children.
            _calculatedDataChild = GenerateDataObject(def.TransformedDefinition, state, isTransformable);

            // The override below returns early for this sender, so this child's points reach
            // listeners only through ProcessUpdate.
            _calculatedDataChild.DataPointsChanged += OnChildrenDataChanged;

            _calculatedDataChild.SubstitutedFqlItemUpdated += RaiseSubstitutedFqlUpdated;
            _calculatedDataChild.TransformationAppliedFqlItemUpdated += RaiseTransformationAppliedFqlItemUpdate;
        }

        #endregion

        #region interface

        #region request
        public override void SetParent(ICS_Object parent)
        {
            Contract.Requires(parent != null);
            _calculatedDataChild.Parent = parent;
            base.SetParent(parent);
        }

        public override void SetTicker(string ticker)
        {
            Contract.Requires(ticker != null);
            _calculatedDataChild.SetTicker(ticker);
            base.SetTicker(ticker);
        }

        public override void SetTransformations(IEnumerable<IIntradayTransformation> trans)
        {
            Contract.Requires(trans != null);
            // The calculated child gets the list unchanged, while the base gives every
            // non-transformed child its own per-child copies.
            _calculatedDataChild.ApplyIntradayTransformations(trans);
            base.SetTransformations(trans);
        }

        /// <summary>
        /// Series transformations go only to the calculated child.
        /// </summary>
        public void SetSeriesTransformations(IReadOnlySeriesTransformationsList seriesTransformations)
        {
            _calculatedDataChild.SetSeriesTransformations(seriesTransformations);
        }

        public override void RequestUpdate(DataRequestGroup group, DataSourceParameter para)
        {
            Contract.Requires(group != null);
            Contract.Requires(para != null);

            CreateNewInternalDataCache();

            // The calculated child is requested with the caller's parameters, before the frequency
            // override and start-date change below.
            _calculatedDataChild.RequestUpdate(false, group, para);

            var p = para;
            //['u' calculation charts will be applied by the frequency override in the calculation]
            if (CalculationFrequency != FrequencySetting.Blank)
            {
                // From here on, p is used only for the non-transformed children's requests.
                p = p.With(freq: CalculationFrequency);
            }

            var freqWithoutTd = p.Frequency.ResolvedId;
            // A resolved id ending in "TD", in any case, loses those two letters, so "QTD" becomes
            // "Q".
            if (freqWithoutTd.EndsWith("TD", StringComparison.InvariantCultureIgnoreCase))
            {
                freqWithoutTd = freqWithoutTd.Remove(freqWithoutTd.Length - 2);
            }

            // For every transformation except the one with id "Exponential Moving Average", the
            // start date is moved back. When CalculationFrequency is Daily, the format has no
            // placeholders and the result is always "-1AY". Otherwise, with start S,
            // BackwardPeriod 20 and frequency "D", it becomes "S-20D". The start comes from the
            // caller's para.
            if (!TransformationDef.Id.Equals("Exponential Moving Average"))
            {
                //Calculate the start date for the non-transformed datachildren
                var availableDate = string.Format(CalculationFrequency == FrequencySetting.Daily ? "-1AY" : "{0}-{1}{2}", para.StartDate.GetFqlCompliantString(), TransformationDef.Args.BackwardPeriod, freqWithoutTd);
                p = p.With(sd: new ContextRelativeDate(availableDate));
            }

            var dict = p.Variables;
            // The varREL_DATA variable is emptied before the children are requested.
            dict["varREL_DATA"] = string.Empty;
            p = p.With(variables: dict);

            foreach (var nonTransformedChild in NonTransformedDataChildren.Values)
            {
                nonTransformedChild.DataChild.RequestUpdate(false, group, p);
            }

            // Built from the adjusted parameters, always with the tick flag false, and replaced on
            // every request.
            Transformation = TransformationFactory.CreateTransformation(TransformationDef, _services, p.ColorParams, p.Variables, false);
        }

        /// <summary>
        /// The calculated child's result is published first; the non-transformed children are then
        /// processed so the cache and transformation are up to date for later real-time changes.
        /// </summary>
        public override void ProcessUpdate(DataRequestGroup group)
        {
            Contract.Requires(group != null);

            // process update directy from transformed data child
            _calculatedDataChild.ProcessUpdate(false, group);
            var transformedDataPoints = _calculatedDataChild.GetScaledDataPoints();

            RaiseDataSourceUpdated(this, new DataSourceUpdatedEventArgs(DataSourceUpdatedType.ReplaceAll, Types, transformedDataPoints));

            //process updates from the non-transformed children
            foreach (var pair in NonTransformedDataChildren)
            {
                var child = pair.Value.DataChild;
                var key = pair.Key;

                child.ProcessUpdate(false, group);

                // update the cached data points
                CachedNonTransformedDataPoints.AddDataPoints(key, child.GetScaledDataPoints());
            }

            Dictionary<string, DataPoint[]> dataPointsToTransform;
            if (!CachedNonTransformedDataPoints.TryGetDataPoints(out dataPointsToTransform)) return;

            Transformation.TransformRT(dataPointsToTransform);     //don't bother with the results - it is transform-as-series, so not used for anything.
        }

        public override void CancelRealTimeRequest()
        {
            //the calculated child is not one of the non-transformed children, so we need to disconnect it ourselves.
            _calculatedDataChild.DisconnectFromDataSource();

            base.CancelRealTimeRequest();
        }

        #endregion

        #region listener

        protected override void OnChildrenDataChanged(object sender, DataPointsChangedEventArgs args)
        {
            Contract.Requires(args != null);
            // Calculated-child changes are not cached or transformed here.
            if (sender == _calculatedDataChild) return;

            base.OnChildrenDataChanged(sender, args);
        }

        /// <summary>
        /// Re-raised with the calculated child as sender.
        /// </summary>
        private void RaiseTransformationAppliedFqlItemUpdate(object sender, TransformationAppliedFqlUpdatedEventArgs args)
        {

            var handler = TransformationAppliedFqlItemUpdated;
            if (handler != null) handler(sender, args);
        }

        /// <summary>
        /// Re-raised with the calculated child as sender.
        /// </summary>
        private void RaiseSubstitutedFqlUpdated(object sender, SubstitutedFqlUpdatedEventArgs args)
        {

            var handler = SubstitutedFqlItemUpdated;
            if (handler != null) handler(sender, args);
        }

        #endregion

        #endregion
    }
}
