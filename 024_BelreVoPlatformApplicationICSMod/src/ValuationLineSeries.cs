/*
 * A reference line series that draws one point at the last value of a parent series, located by
 * plot number and series number. Each update fetches the primary ticker's price for the end date
 * and moves the line back to the parent's last point. It then resolves a per-share denominator,
 * either the parent's last Y or a fixed value, and refreshes the per-share value property. The
 * parent link and the denominator can be saved and restored as auxiliary template information.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.Application.ICS.Core;
using Newtonsoft.Json;
using DrawStyle = BelreVo.Interop.WelleDor.DrawStyle;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class ValuationLineSeries : ICS_Series, IReferenceLineSeries
    {
        private const string DefaultNoParentTitle = "Theoretical Valuation";

        public const string LinePositionPropertyName = "LinePosition"; 
        public const string ParentSeriesIndexPropertyName = "ParentSeriesIndex";         
        public const string PerShareDenominatorPropertyName = "PerShareDenominator";
        public const string LastDatePricePropertyName = "LastDatePrice";
        public const string PerShareDenominatorValuePropertyName = "PerShareDenominatorValue";
        public const string ParentSeriesShortNamePropertyName = "ParentSeriesShortName";

        private readonly ObservableProperty<double> _linePostion;
        private readonly ObservableProperty<int> _parentSeriesIndex;
        private readonly ObservableProperty<PerShareDenominatorInfo> _perShareDenominator;
        private readonly ObservableProperty<double> _lastDatePrice;
        private readonly ObservableProperty<double> _perShareDenominatorValue;
        private readonly ObservableProperty<string> _parentSeriesShortName;
        /// <summary>
        /// This is a plain field set only by SetParentSeries. Together with ParentSeriesIndex it
        /// locates the parent series.
        /// </summary>
        private int _parentSeriesPlotIndex;

        public ValuationLineSeries(
            ICS_State state,
            string seriesName,
            IList<string> daAttrs)
            : base(
                   state,
                   CreateDataForValuationSeries(state, seriesName),
                   state.GetSeriesCollection().getValuationLineSeries(),
                   seriesName,
                   daAttrs,
                   DefaultNoParentTitle,
                   EndOfLineLabelsType.LatestValueOnAxis,
                   new IcsDrawStyle(
                       LineDrawStyleCategory.Instance,
                       BelreVo.Interop.WelleDor.DrawStyle.FC_DRAW_LINE | BelreVo.Interop.WelleDor.DrawStyle.FC_DRAW_LINE),
                   null,
                   null)
        {
            _linePostion = CreateProperty<double>(LinePositionPropertyName);
            _parentSeriesIndex = CreateProperty<int>(ParentSeriesIndexPropertyName);
            // The denominator starts out parent-based, and its resolved value stays NA until a
            // parent is found.
            _perShareDenominator = CreateProperty(PerShareDenominatorPropertyName, PerShareDenominatorInfo.CreateParentBasedDenominator());
            _lastDatePrice = CreateProperty(LastDatePricePropertyName, 0.0);
            _perShareDenominatorValue = CreateProperty<double>(PerShareDenominatorValuePropertyName, NA.Val);
            _parentSeriesShortName = CreateProperty(ParentSeriesShortNamePropertyName, string.Empty);

            InitSeries();
        }

        private void InitSeries()
        {
            // The label attributes are copied into a new dictionary, so overriding the position
            // does not change the shared last-value-on-axis set. Each pair is then written to the
            // user attributes.
            var squared = new Dictionary<string, string>(SeriesQuickLabelsData.LastValueOnAxisLabelType);
            squared[SeriesQuickLabelsEnumExtensionMethods.GetFdsAttribute(SeriesQuickLabelAttribute.Position)] = "3";
         
            foreach (var attr in squared)
            {
                ObjectAttributes.ChangeUserAttribute(attr.Key, attr.Value);
            }

            // The tooltip and children are set up first. The chart is then updated before the line
            // is moved to the parent's last point.
            UpdateTooltip();
            SetChildrensParent();
            this.EnsureActivatedDataAreOnFdsChartAndUpdated();
            this.ResetLinePositionAndPerShareDenominator();
        }

        private double LastDatePrice
        {
            get { return _lastDatePrice.Value; }
            // Setting the price re-resolves the denominator, which keeps the two in step for
            // PerShareValue.
            set
            {
                _lastDatePrice.Value = value;
                UpdatePerShareDenominatorValue();
            }
        }

        public PerShareDenominatorInfo PerShareDenominator
        {
            get { return _perShareDenominator.Value; }
            set
            {
                _perShareDenominator.Value = value;
                UpdatePerShareDenominatorValue();
            }
        }

        public double PerShareValue
        {
            // This is the last-date price divided by the resolved denominator; for example, 50
            // over 25 gives 2.
            get { return LastDatePrice / PerShareDenominatorValue; }
        }

        private double PerShareDenominatorValue
        {
            get { return _perShareDenominatorValue.Value; } 
            set { _perShareDenominatorValue.Value = value; }
        }

        internal override IEnumerable<ICS_Data> DataForDataView
        {
            // Returning no data keeps this series out of the data view.
            get { return Enumerable.Empty<ICS_Data>(); }
        }

        /// <summary>
        /// Returns the parent's last scaled Y as a double. It returns NA when there is no parent,
        /// no primary source, no point list or an empty one. It backs the parent-based denominator.
        /// </summary>
        private double GetParentSeriesLastYOrNA()
        {
            var parentSeries = ParentSeries;

            if (null == parentSeries)
            {
                return NA.Val;
            }
            var dataSource = parentSeries.GetDefaultPrimaryDataSource();
            if (dataSource == null)
            {
                return NA.Val;
            }
            if (dataSource.GetScaledDataPoints() == null)
            {
                return NA.Val;
            }
            
            var prim2DataPoints = dataSource.GetScaledDataPoints();
            if (prim2DataPoints.Any() == false)
            {
                return NA.Val;
            }
            return prim2DataPoints.Last().Y.ValueAs<double>();
        }

        /// <summary>
        /// Moves the line to the parent's last point. The denominator returns to parent-based, and
        /// this series' data is replaced by one point at the parent's last X and Y. LinePosition
        /// takes that Y if it is a double, otherwise NA. Without a parent nothing changes; without
        /// either data source only the denominator is reset. Because ProcessUpdate calls this
        /// method, every update restores these parent-based values.
        /// </summary>
        private void ResetLinePositionAndPerShareDenominator()
        {
            if (ParentSeries == null)
            {
                return; // nothing to do
            }

            PerShareDenominator = PerShareDenominatorInfo.CreateParentBasedDenominator();

            var thisSeriesData = GetDefaultPrimaryDataSource();
            var parentData = ParentSeries.GetDefaultPrimaryDataSource();

            if (thisSeriesData == null || parentData == null)
            {
                return;
            }

            var originalLastYValue = parentData.LastYDataPoint();
            var originalLastXValue = parentData.LastXDataPoint();

            thisSeriesData.ReplaceAllDataPoints(new[]
            {
                new DataPoint(originalLastXValue, originalLastYValue)
            });

            LinePosition = (originalLastYValue as double?) ?? NA.Val;

            this.EnsureActivatedDataAreOnFdsChartAndUpdated();
            UpdatePerShareDenominatorValue();
        }

        /// <summary>
        /// Keeps the X of the current single point and moves only its Y. The series must already
        /// hold at least one point, since First is used.
        /// </summary>
        public void SetLinePosition(double newPosition)
        {
            LinePosition = newPosition;

            var thisSeriesData = GetDefaultPrimaryDataSource();
            var existingX = thisSeriesData.GetScaledDataPoints().First().X.Value;
            thisSeriesData.ReplaceAllDataPoints(new List<DataPoint>()
            {
                new DataPoint(existingX, newPosition)
            });
            
            this.EnsureActivatedDataAreOnFdsChartAndUpdated();
        }

        private void UpdatePerShareDenominatorValue()
        {
            // A parent-based denominator resolves to the parent's last Y, while a specific-value
            // one uses its stored value. Both the price setter and the denominator setter call
            // this.
            PerShareDenominatorValue = (PerShareDenominator.DenominatorType == PerShareValuationDenominatorType.ParentSeries)
                ? GetParentSeriesLastYOrNA()
                : PerShareDenominator.DenominatorValue;
        }

        internal ICS_Series ParentSeries
        {
            get
            {
                // The parent is looked up on each read. It is the plot whose number matches the
                // stored plot index, then that plot's primary series whose number matches
                // ParentSeriesIndex. The result is null if either is missing.
                var plot = _state.GetIcsChart().Plots.FirstOrDefault(p => p.PlotNumber == _parentSeriesPlotIndex);
                if (plot == null)
                {
                    return null;
                }

                return plot.GetPrimarySeriesList().FirstOrDefault(ser => ser.SeriesNumber == ParentSeriesIndex);
            }
        }

        public int ParentSeriesPlotIndex
        {
            get { return _parentSeriesPlotIndex; }
        }

        public int ParentSeriesIndex
        {
            get { return _parentSeriesIndex.Value; }
            set
            {
                _parentSeriesIndex.Value = value;
                // Changing the index moves the line to the new parent's last point at once.
                ResetLinePositionAndPerShareDenominator();
            }
        }

        public double LinePosition
        {
            get { return _linePostion.Value; }
            private set { _linePostion.Value = value; }
        }

        public ValuationLineInfo GetAuxilarySerializationInfo()
        {
            // Captures the parent's series and plot numbers and the denominator, which
            // ApplyAuxilarySerializationInfo restores.
            return new ValuationLineInfo(
                this.ParentSeriesIndex,
                this._parentSeriesPlotIndex,
                this.PerShareDenominator);
        }

        public void ApplyAuxilarySerializationInfo(ValuationLineInfo info)
        {
            Contract.Requires(info != null, "null != info");

            // The parent is set first because doing so resets the denominator to parent-based.
            // Applying the saved denominator afterwards keeps it from being overwritten.
            this.SetParentSeries(info.ParentPlotNumber, info.ParentSeriesNumber);
            this.PerShareDenominator = info.DenominatorInfo;
        }

        /// <summary>
        /// Sets which series will be the parent.  This method is to be used by the
        /// templatizer only as it will also update the internal state necessary to deal
        /// with the other template data but not set directly with this object.
        /// </summary>
        public void SetParentSeries(int parentPlotNum, int parentSeriesNum)
        {
            // The plot index is set before the series index, because the series index setter looks
            // up the parent through it.
            _parentSeriesPlotIndex = parentPlotNum;
            ParentSeriesIndex = parentSeriesNum;
            ResetLinePositionAndPerShareDenominator();
        }

        private string GetDisplayTitle()
        {
            if (ParentSeries != null)
            {
                // This also caches the short name in an observable property. A parent short name
                // of Price gives the title Theoretical Price.
                _parentSeriesShortName.Value = ParentSeries.GetDefaultSeriesInfo().getShortName();
                return @"Theoretical " + _parentSeriesShortName.Value;
            }

            _parentSeriesShortName.Value = DefaultNoParentTitle;
            return _parentSeriesShortName.Value;
        }

        public override void UpdateTooltip()
        {
            _tooltip = GetDisplayTitle();
            ObjectAttributes.ChangeUserAttribute("TooltipText", _tooltip);
            // The tooltip is written both to the object's user attributes and directly to the
            // chart.
            State.GetChart().SetAttribute(Name, default(BelreVo.Interop.WelleDorUnicode.SetFlags),
                "TooltipText", _tooltip);
        }

        internal override SeriesMenuInfo GetMenuInfo()
        {
            // Turns off the menu features set below and leaves frequency to GetSupportsFrequency.
            var menuInfo = base.GetMenuInfo();
            menuInfo.SupportsDuplicate = false;
            menuInfo.SupportsChangeCurrency = false;
            menuInfo.IsAuditable = false;
            menuInfo.IsDrawingTool = false;
            menuInfo.SupportsAddSeries = false;
            menuInfo.SupportsParallelCopy = false;
            menuInfo.SupportsYAxis = false;
            menuInfo.SuportsFrequency = GetSupportsFrequency();
            menuInfo.SupportsAnnotation = false;
            menuInfo.SupportsPeriod = false;
            return menuInfo;
        }

        /// <summary>
        /// This method is static because it runs as a base constructor argument, before the
        /// instance exists. The data is built from the valuation line behavior on a no-op axis.
        /// </summary>
        private static IDataGroup CreateDataForValuationSeries(
            ICS_State state,
            string seriesLevelParentName)
        {
            var behavior = state.GetSeriesCollection().getValuationLineSeries().Behavior;
            return ICS_Factories.CreateDataFromBehavior(
                state,
                seriesLevelParentName,
                behavior,
                NoopAxis.Instance, true);
        }

        /// <summary>
        /// Left empty, so this series adds no stats attributes.
        /// </summary>
        public override void SetFdsStats(ref List<ChartAttribute> attrs)
        {            
           
        }

        /// <summary>
        /// Builds the request for the primary ticker from the price series FQL after mapping the
        /// varSD placeholder to varED.
        /// </summary>
        FqlRequest GetPriceRequest()
        {
            var priceSeries = _state.GetSeriesCollection().getPriceSeries();
            var fql = priceSeries.getFQLString();

            TernarySearchTree<string> dict = new TernarySearchTree<string>(false);
            dict.Insert("varSD", "varED");
            string dataItemId = fql.ReplaceValues(dict);
            var param = this.State.ParseFQLParameters(dataItemId);
            return new FqlRequest(this.State.GetIcsChart().PrimaryTicker, param);
        }

        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
            // A freshly built request is used for the lookup, so the match depends on how
            // FqlRequest defines equality. If the group holds no price request, the price becomes
            // NA.
            if (fqlRequests.FqlGroup.Requests.ContainsKey(GetPriceRequest()))
            {
                LastDatePrice = NaConvert.Convert<double>(fqlRequests.GetResult(GetPriceRequest()).FirstOrDefault());
            }
            else
            {
                LastDatePrice = NA.Val;
            }
            UpdateTooltip();
            // The label is recomputed from the display title and written both to the user
            // attributes and to the chart.
            LabelFormatString = GetDisplayTitle();
            ObjectAttributes.ChangeUserAttribute(LabelPropertyName, GetLegendLabel());
            this.State.GetChart().SetAttribute<string>(this.Name,
                default(BelreVo.Interop.WelleDorUnicode.SetFlags),
                LabelPropertyName,
                this.Label);
            // The line is moved to the parent's latest point before the attribute properties and
            // the per-share value are updated.
            ResetLinePositionAndPerShareDenominator();
            ProcessAttributePropsUpdate(fqlRequests,updateChildren);
            UpdateValuationPerShareValueProperty();
            
        }

        private void UpdateValuationPerShareValueProperty()
        {
            List<SeriesFdsChartProperty> props =
                _state.GetPropertyLibrary()
                    .SeriesProperties.GetProperty("VALUATION_PER_SHARE_VALUE", this);

            DataRequestGroup request = new DataRequestGroup();

            foreach (var prop in props)
            {
                prop.RequestUpdate(this, request);
            }

            // The per-share property requests go into a group of their own, which is fetched and
            // waited on before the properties process their results.
            _state.DataFetcher.ExecuteAsync(request).Wait();

            foreach (var prop in props)
            {
                prop.ProcessUpdate(this, request);
            }
        }

        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
            // Queues the price request that ProcessUpdate later reads, along with the attribute
            // property requests.
            fqlRequests.AddRequest(GetPriceRequest());
            RequestAttributePropsUpdate(fqlRequests, updateChildren);

        }

        public bool HandleDrop(ReferenceLineDropEventArgs args)
        {
            double y;
            // Drop text that is not a number returns false and leaves the line unchanged. A number
            // moves the single point's Y while keeping its X.
            if (!double.TryParse(args.Value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out y))
            {
                return false;
            }
            
            var currentData = GetDefaultPrimaryDataSource();
            IComparable existingX = currentData.GetScaledDataPoints().First().X.Value;
            currentData.ReplaceAllDataPoints(new[]
            {
                new DataPoint(existingX, y)
            });
            LinePosition = y;
            return false;
        }

        public override bool IsEditable
        {
            get { return false; }
        }

        public override bool IsDoubleClickable
        {
            get { return false; }
        }

        public override bool IsPlotEnumerable
        {
            get { return true; }
        }



        public override bool GetSupportsCurrency()
        {
            return false;
        }

        #region Serialization Classes

        /// <summary>
        /// Holds a denominator setting that cannot change after construction. Only fields marked
        /// JsonProperty are serialized, and the private parameterless constructor is the one marked
        /// for Json.NET.
        /// </summary>
        [Serializable]
        [JsonObject(MemberSerialization.OptIn)]

        public class PerShareDenominatorInfo
        {
            [JsonConstructor]
            private PerShareDenominatorInfo()
            {
            }

            private PerShareDenominatorInfo(PerShareValuationDenominatorType denominatorType, double denominatorValue)
            {
                _denominatorType = denominatorType;
                _denominatorValue = denominatorValue;
            }

            [JsonProperty("DenominatorType")]
            private readonly PerShareValuationDenominatorType _denominatorType;
            public PerShareValuationDenominatorType DenominatorType
            {
                get { return _denominatorType; }
            }

            [JsonProperty("DenominatorValue")]
            private readonly double _denominatorValue;
            public double DenominatorValue
            {
                get { return _denominatorValue; }
            }

            public static PerShareDenominatorInfo CreateParentBasedDenominator()
            {
                // Parent-based denominators carry NA, because their value comes from the parent's
                // last Y.
                return new PerShareDenominatorInfo(PerShareValuationDenominatorType.ParentSeries, NA.Val);
            }

            public static PerShareDenominatorInfo CreateSpecificValueDenominator(double value)
            {
                return new PerShareDenominatorInfo(PerShareValuationDenominatorType.Value, value);
            }
        }

        #endregion
    }
}
