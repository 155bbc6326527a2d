using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Utilities;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;


namespace BelreVo.Platform.Application.ICS.Model.Property
{
    /// <summary>
    /// The public Name is the series mapping base name followed by the undecorated name, so two
    /// series can expose the same label without clashing.
    /// </summary>
    public class SeriesFdsChartProperty : FdsChartProperty
    {
        protected readonly ICS_Series _parentSeries;
        protected readonly SeriesFdsChartPropertyInfo _propertyInfo;

        /// <summary>
        /// A property of one series: its definition is the shared info's, in the Series category.
        /// </summary>
        internal SeriesFdsChartProperty(ICS_State state, ICS_Series series, SeriesFdsChartPropertyInfo spi)
            : base(state, spi.Label, FdsChartPropertyCategoryType.Series)
        {
            _parentSeries = series;
            _propertyInfo = spi;
        }

        public string UndecoratedName
        {
            get { return _name.Value; }
        }

        public override string Name
        {
            get
            {
                return CreatePropertyBaseName() + _name.Value;
            }
            set
            {
                // The name and formula are derived from the parent series and the shared info, so
                // setting them is rejected.
                throw new InvalidOperationException("Cannot change name of a series property.");
            }
        }
        public override string Formula
        {
            get
            {
                return FormatFormula(UnformattedFormula);
            }
            set
            {
                throw new InvalidOperationException("Cannot change the formula of a series property");
            }
        }
        public override string UnformattedFormula
        {
            get
            {
                return GetSeriesPropertyFormula(_formula.Value);
            }
        }

        // override this for specialized parsing.
        protected virtual string GetSeriesPropertyFormula(string undecoratedFormula)
        {
            return undecoratedFormula;
        }

        /// <summary>
        /// Series-specific rewrites are applied before the base formatting, so that the base
        /// formatting sees explicit series references.
        /// </summary>
        protected override string FormatFormula(string unformattedFormula)
        {
            var toFormat = new StringBuilder(unformattedFormula);

            // We know the undecorated formula may contain decorated property references, the syntax of which will be the same
            // as that of a DummySeriesFdsChartProperty (<Series.Field("Foo","CLOSE")>), so we want to do the replacements for those
            // type references using the same semantics.

            foreach (var kvp in AdditionalReplacements())
            {
                // StringBuilder.Replace replaces every occurrence, and the rules are applied in
                // dictionary order, so one rule's output can be rewritten by a later rule.
                toFormat.Replace(kvp.Key, kvp.Value);
            }

            return base.FormatFormula(toFormat.ToString());
        }

        protected string CreatePropertyBaseName()
        {
            return SeriesHelpers.GetSeriesMappingBaseName(_parentSeries, 0);
        }

        protected override FdsChartPropertyFormat Format
        {
            get { return this._propertyInfo.Format; }
            // Setting this is ignored; the format always comes from the shared _propertyInfo.
            set { }
        }

        /// <summary>
        /// Two attributes are produced: a global one under the decorated name, and one scoped to
        /// the parent series under the undecorated name. Both carry the same value.
        /// </summary>
        public override List<ChartAttribute> GetAttributes(string currentValue)
        {
            return new List<ChartAttribute>()
            {
                new ChartAttribute() { ObjectName = "", AttributeName = Name, AttributeValue = currentValue},
                new ChartAttribute() { ObjectName = _parentSeries.Name, AttributeName = UndecoratedName, AttributeValue = currentValue}
            };
        }

        protected override string GetSeriesTicker()
        {
            return _parentSeries.Ticker;
        }

        private Dictionary<string, string> AdditionalReplacements()
        {
            var basename = CreatePropertyBaseName();
            var replacements = new Dictionary<string, string>
            {
                {"<FDSProperty ", "<FDSProperty object=\"" + _parentSeries.Name + "\" "},

                // Support the YDATA and XDATA shortcuts to refer to the series mappings explicitly.
                {"<YDATA>", basename + "Y"},
                {"<XDATA>", basename + "X"},
            };

            // This may seem convoluted, so, here's why we do:
            // FDS Charting allows a formula to reference another property without explicitly
            // naming the type using the syntax: <PropertyName>.  It also allows you to 
            // override that process by explicitly specifying the type.
            // We've added the series specific property type so you can do <SeriesProp>, but
            // we also need to allow using the formula syntax for prior versions of calcs, which 
            // need to have PnL and Ent Val work.  So, we allow the conversion of <PHIST(P/E)> 
            // to <SeriesProp("PHIST(P/E)")> by executing the following transformation:

            // For each reference that can be resolved to some other property, make a replacement rule
            // that replaces it with an explicit type using the series specific property.
            foreach (var prop in _state.GetPropertyLibrary().ParseToBaseProperty(this.UnformattedFormula).OfType<DummySeriesFdsChartProperty>())
            {
                // Skip replacement if the property is already a series property reference.
                if (Globals.MatchesSeriesPropertyPattern(prop.Name))
                {
                    continue;
                }

                // Only the first resolution is used, and only when it is a series property. When a
                // non-series property comes first, no rule is added.
                var resolved = _state.GetPropertyLibrary().ConvertDummySeriesProperty(prop, _parentSeries).FirstOrDefault() as SeriesFdsChartProperty;

                // Only do the replacement if we find the property.  If the property is
                // not found, leave the reference as-is.
                if (resolved != null)
                {
                    replacements[Util.MakeTag(prop.Name)] = Util.MakeTag(resolved.Name);
                }
            }
            return replacements;
        }

        protected override DataSourceParameter GenerateDataSourceParameter()
        {
            DataSourceParameter param = base.GenerateDataSourceParameter();

            var freq = _parentSeries.Frequency;
            // The series frequency follows the chart, and then automatic is turned into the
            // chart's computed frequency. This order matters because the chart's frequency may
            // itself be automatic.
            if (freq.Equals(FrequencySetting.ChartFrequency))
            {
                freq = _state.GetIcsChart().Frequency;
            }
            if (freq.IsAutomatic())
            {
                freq = _state.GetIcsChart().AutomaticFrequency;
            }


            param = param.With(
                (_parentSeries.StartDate).GetResolvedCRD(),
                (_parentSeries.EndDate).GetResolvedCRD(),
                freq
                ,
                _parentSeries.CurrencyResolver.FetchCurrency

            );

            // Both varID and the name variables are keyed on the series ticker, while IC_NAME uses
            // the chart's primary ticker.
            param.Variables["varID"] = _parentSeries.GetTicker();

            var priTickerName = _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().GetMetadata(_state.GetIcsChart().PrimaryTicker).CompanyName;
            var seriesTickerName = _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().GetMetadata(_parentSeries.GetTicker()).CompanyName;

            // An NA company name becomes an empty string, so the variables never carry the NA
            // marker.
            priTickerName = priTickerName == NA.Val ? string.Empty : priTickerName;
            seriesTickerName = seriesTickerName == NA.Val ? string.Empty : seriesTickerName;

            param.Variables["varID_NAME"] = seriesTickerName; //keeping both for backwards compatibility
            param.Variables["IC_NAME"] = priTickerName;

            // A series with no relative benchmark sends an empty ticker and name.
            var relBm = _parentSeries.GetRelativeTicker() ?? string.Empty;
            param.Variables["varREL_BM"] = relBm;
            var relBmName = _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().GetMetadata(relBm).CompanyName;
            relBmName = relBmName == NA.Val ? string.Empty : relBmName;
            param.Variables["varREL_BM_NAME"] = relBmName;


            // Series that are not valuation lines send NA.Val here. The invariant culture keeps
            // the decimal separator fixed whatever the user's locale.
            param.Variables["varValuationPerShareValue"] = (_parentSeries is ValuationLineSeries ? ((ValuationLineSeries)_parentSeries).PerShareValue : NA.Val).ToString(CultureInfo.InvariantCulture);
            // if the series short name is set and doesn't match the default
            // then change the variable


            string seriesShortName = _parentSeries.GetDefaultSeriesInfo().getShortName();

            var seriesDefaultBehavior = _state.ServiceProvider.GetServiceOrThrow<BelreVo.Platform.Application.ICS.Model.Services.ISeriesLibrary>().DefaultSeriesBehavior;
            var defaultableSeriesInfo =  new SeriesInfo(seriesDefaultBehavior);
            // The variable is set only when the short name differs from the default one, so its
            // absence means the default is in use.
            if (seriesShortName != defaultableSeriesInfo.getShortName())
                param.Variables["varSeriesShortName"] = seriesShortName;

            // The replacement rules are also passed as variables, so whoever handles the request
            // sees the same mapping.
            foreach (var kvp in AdditionalReplacements())
            {
                param.Variables[kvp.Key] = kvp.Value;
            }

            return param;
        }
        
    }
}
