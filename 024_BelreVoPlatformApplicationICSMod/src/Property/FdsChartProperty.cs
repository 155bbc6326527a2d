/*
 * Represents one named chart property whose value comes from a data source built from its
 * definition and formula, and pushes that value to the chart as attributes. Changing the name,
 * formula, id type or custom id rebuilds the immutable definition, replaces the DataSourceManager,
 * and calls Update. Update sends a blank value, requests data for every referencing object in one
 * group, waits for the fetch, then processes the results. Child properties parsed from the formula
 * are requested and processed before the parent. Incoming values arrive through OnValueUpdated,
 * are formatted by result type, cached as CurrentValue and raised to the chart through the
 * property library.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Extensions;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.Property.DataSources;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Utilities;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Xml;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    public class FdsChartProperty : BaseFdsChartProperty, IFdsChartProperty
    {
        #region VARIABLES
        
        /// <summary>
        /// Replaced, not mutated, whenever name, formula or ids change, through the With copies.
        /// </summary>
        private FdsChartPropertyDefinition _definition;
        protected readonly ICS_State _state;
        private DataSourceManager _dataSourceManager;
        private List<BaseFdsChartProperty> _children;
        /// <summary>
        /// Holds the last formatted value, or empty after removal or when the data is NA.
        /// </summary>
        private string _currentValue;
        #endregion

        #region PROPERTIES
        public FdsChartPropertyDefinition Definition
        {
            get
            {
                return this._definition;
            }
        }

        protected virtual FdsChartPropertyFormat Format { get; set; }

        protected DataSourceManager DataSourceManager
        {
            get { return _dataSourceManager; }
            set
            {
                // Before the swap, the old manager is unsubscribed and disposed, so it can no
                // longer push values into this property. Only the newest manager feeds
                // OnValueUpdated.
                Contract.Requires(value != null);
                if (_dataSourceManager != null)
                {
                    _dataSourceManager.ValueUpdated -= OnValueUpdated;
                    _dataSourceManager.Dispose();
                }
                _dataSourceManager = value;
                _dataSourceManager.ValueUpdated += OnValueUpdated;
            }
        }

        public string CurrentValue
        {
            get { return _currentValue; }
        }

        #endregion

        #region constructors & factories

        public FdsChartProperty(ICS_State state, FdsChartPropertyDefinition def, FdsChartPropertyCategoryType category)
        {
            Contract.Requires(def != null);
            Contract.Requires(state != null);

            this._currentValue = string.Empty;
            this._definition = def;
            this._state = state;

            // Format comes from the property library. GetRelevantMqPreferences later writes time
            // zone and date format into this same object.
            this.Format = this._state.GetPropertyLibrary().Format;

            // The manager is created before the observable properties, so Ticker and the change
            // handlers always find one.
            this.DataSourceManager = new DataSourceManager(def.SourceDefinition, this._state.ServiceProvider);
            this._categoryType = CreateProperty(CategoryTypePropertyName, category);
            this._name = CreateProperty(NamePropertyName, this._definition.Name);
            this._name.ValueChanged += OnNameChanged;
            // The formula is seeded only from the end-of-day initial definition. The intraday
            // formula is overwritten with the same text on the first formula change.
            this._formula = CreateProperty(FormulaPropertyName, this._definition.SourceDefinition.EndOfDayDefinition.InitialDefinition.Formula);
            this._formula.ValueChanged += OnFormulaChanged;
            this._idType = CreateProperty(IdTypePropertyName, this._definition.SourceDefinition.Id);
            this._idType.ValueChanged += OnIdTypeChanged;
            this._customId = CreateProperty(CustomIdPropertyName, this._definition.SourceDefinition.CustomId);
            this._customId.ValueChanged += OnCustomIdChanged;
            this._hideFromPropertyLibrary = CreateProperty(HidePropertyName, def.HideFromPropertyLibrary);
        }

        #endregion

        #region TICKER
        public string Ticker
        {
            get { return this.DataSourceManager.Ticker; }
        }
        #endregion

        #region CATEGORYTYPE

        private readonly ObservableProperty<FdsChartPropertyCategoryType> _categoryType;

        public FdsChartPropertyCategoryType CategoryType
        {
            get { return _categoryType.Value; }
            // Internal, so only code in this assembly can move a property between categories. That
            // changes what IsDeletable and IsEditable allow.
            internal set { this._categoryType.Value = value; }
        }

        public static readonly string CategoryTypePropertyName = "CategoryType";

        #endregion

        #region NAME
        public override string Name
        {
            get { return _name.Value ; }
            set { // Verify the name is the only reason this is allowed to be changed
                // A rejected name returns silently, with no exception, so callers must re-read
                // Name to learn whether the change took effect.
                if (!CanChangeNameTo(value))
                    return;
                // Inform all Objects that these need to be updated
                foreach (ICS_Object obj in this._state.GetPropertyReferenceObjects(this))
                {
                    ChangeChartPropertyName(obj, this);
                }
                // Send the Removal Message to FDSChart
                this._state.GetPropertyLibrary().RaiseRemovePropertiesFromFdsChart(this.GetAttributes(string.Empty));

                // Trigger PropertyChanged event for everyone else
                this._name.Value = value;
            }
        }
        public static readonly string NamePropertyName = "Name";
        protected readonly ObservableProperty<string> _name;

        public string DisplayName
        {
            get { return this._definition.DisplayName; }
        }
        /// <summary>
        /// A rename is allowed only when the property is deletable and the library holds no
        /// property under the new name. Renaming to the current name also fails, because the lookup
        /// finds this property.
        /// </summary>
        private bool CanChangeNameTo(string newName)
        {
            if (!this.IsDeletable())
                return false;

            if (this._state.GetPropertyLibrary().GetProperty(newName) != null)
                return false;
            return true;
        }

        private void OnNameChanged(object sender, ValueChangedEventArgs<string> args)
        {
            // The old subscription is cancelled first, so no update under the old name arrives
            // after the rename. The chart and library are then reparsed, since other formulas may
            // refer to properties by name.
            DataSourceManager.CancelRealTimeSubscription();
            this._definition = this._definition.With(name: args.NewValue);
            var pl = this._state.GetPropertyLibrary();
            this._state.GetIcsChart().ReparseProperties();
            pl.ReparsePropertiesChildren();
            Update();
            // propagate the name change to the library and chart;
        }

        /// <summary>
        /// Objects that are neither single-dimension attribute holders nor ICS_Data are left
        /// unchanged.
        /// </summary>
        private static void ChangeChartPropertyName(ICS_Object icsObject, FdsChartProperty property)
        {
            // one dimension chart's attributes are stored in object attributes
            var chart = icsObject as ISingleDimensionAttributes;
            if (chart != null)
            {
                chart.ObjectAttributes.ChangeChartPropertyName(property);
                return;
            }

            // first row in a two row chart is stored in the X ojbect of a char
            var xver = icsObject as ICS_Data;
            if (xver != null)
            {
                // For ICS_Data, both the X and Y attribute sets carry the property and must both
                // be renamed.
                xver.X.ObjectAttributes.ChangeChartPropertyName(property);
                xver.Y.ObjectAttributes.ChangeChartPropertyName(property);
                return;
            }
        }
        #endregion

        #region FORMULA
        public virtual string Formula
        {
            get {
                // FormatFormula fills the placeholders, so this getter and UnformattedFormula can
                // differ.
                return this.FormatFormula(this.UnformattedFormula);
            }
            set {
                // The edit is ignored silently for BelreVo and Series properties.
                if (!IsEditable()) return;
                this._formula.Value = value; // Forces a notification of property change
            }
        }

        public virtual string UnformattedFormula
        {
            get { return _formula.Value; }
        }
        

        public static readonly string FormulaPropertyName = "Formula";
        protected readonly ObservableProperty<string> _formula;

        private void OnFormulaChanged(object sender, ValueChangedEventArgs<string> args)
        {
            // ParseChildren reads Formula, which already returns the new value here, so the
            // children match the new formula before the refetch.
            this.ParseChildren();
            IInitialSourceDefinition initialDefEOD = this._definition.SourceDefinition.EndOfDayDefinition.InitialDefinition.With(args.NewValue);
            IInitialSourceDefinition initialDefIntraday = this._definition.SourceDefinition.IntradayDefinition.InitialDefinition.With(args.NewValue);
            FdsChartPropertyPerModeDataSourceDefinition EOD = this._definition.SourceDefinition.EndOfDayDefinition.With(initialDefEOD);
            FdsChartPropertyPerModeDataSourceDefinition Intraday = this._definition.SourceDefinition.IntradayDefinition.With(initialDefIntraday);
            this._definition = this._definition.With(sourceDefinition: this._definition.SourceDefinition.With(endOfDay: EOD, intraday: Intraday));
            // Both modes get the same new formula, and the new manager replaces and disposes the
            // old one through the setter.
            DataSourceManager = new DataSourceManager(this._definition.SourceDefinition, this._state.ServiceProvider);
            Update();
        }

        public void ParseChildren()
        {
            // Children are parsed from the formatted formula, with placeholders already filled.
            this._children = this._state.GetPropertyLibrary().ParseToBaseProperty(this.Formula);
        }

        //returns true iff prop is a formula of the current property formula
        public bool DoesPropertyFormulaContains(FdsChartProperty prop, ICS_Object obj)
        {
            // The search is depth-first over the children evaluated for obj: a direct match
            // returns true at once, otherwise each child's own children are searched.
            foreach (FdsChartProperty fdsChartPropChild in this._state.GetPropertyLibrary().EvaluateBaseProperty(this._children, obj))
            {
                if (fdsChartPropChild == prop)
                {
                    return true;
                }
                if (fdsChartPropChild.DoesPropertyFormulaContains(prop, obj))
                {
                    return true;
                }
            }
            return false;
        }
        protected virtual string FormatFormula(string unformattedFormula)
        {
            // Placeholder {0} takes the decimal places, {1} the date format and {2} the time
            // format. For example, "avg({0})" with 2 decimal places gives "avg(2)". A single
            // unpaired brace makes string.Format throw.
            return string.Format(unformattedFormula, Format.DecimalPlaces, Format.DateFormat, Format.TimeFormat);
        }
        #endregion

        #region ID TYPE
        public FdsChartPropertyIdType IdType
        {
            get {
                return _idType.Value;
            }
            set
            {
                if (!IsEditable()) return;
                this._idType.Value = value;
            }
        }

        public static readonly string IdTypePropertyName = "IdType";
        private readonly ObservableProperty<FdsChartPropertyIdType> _idType;

        private void OnIdTypeChanged(object sender, ValueChangedEventArgs<FdsChartPropertyIdType> args)
        {
            // Only the id changes; formula and name stay, but a new manager is still built and
            // data refetched.
            this._definition = this._definition.With(sourceDefinition: this._definition.SourceDefinition.With(id: args.NewValue));
            DataSourceManager = new DataSourceManager(this._definition.SourceDefinition, this._state.ServiceProvider);
            Update();
        }
        #endregion

        #region CUSTOMID
        public string CustomId
        {
            get { return _customId.Value; }
            set {
                if (!IsEditable()) return;
                this._customId.Value = value;
            }
        }

        public static readonly string CustomIdPropertyName = "CustomId";
        private readonly ObservableProperty<string> _customId;

        private void OnCustomIdChanged(object sender, ValueChangedEventArgs<string> args)
        {
            this._definition = this._definition.With(sourceDefinition: this._definition.SourceDefinition.With(customId: args.NewValue));
            DataSourceManager = new DataSourceManager(this._definition.SourceDefinition, this._state.ServiceProvider);
            Update();
        }
        #endregion

        #region DELETE
        public bool IsDeletable()
        {
            // BelreVo and Series properties can never be deleted. A Template can be deleted only
            // while no object references it, and every other category can always be deleted.
            if (this.CategoryType == FdsChartPropertyCategoryType.BelreVo || this.CategoryType == FdsChartPropertyCategoryType.Series)
            {
                return false;
            }
            if (this.CategoryType == FdsChartPropertyCategoryType.Template && this._state.GetPropertyReferenceObjects(this).Count > 0)
            {
                return false;
            }
            return true;
        }
        #endregion

        #region Editing
        private bool IsEditable()
        {
            // Only User and Template properties accept edits to formula, id type and custom id.
            return this.CategoryType == FdsChartPropertyCategoryType.User || this.CategoryType == FdsChartPropertyCategoryType.Template;
        }
        #endregion Editing
        #region Reference

        public bool IsPropertyReferenced()
        {
            return this._state.GetIcsChart().GetPropertyReferencedObjects(this, true).Any();
        }
        #endregion
        #region RT CHANGES
        // RT methods
        protected virtual bool NeedsResetFormula
        {
            get { return false; }
        }
        #endregion

        #region Update Chart + RT
        public void RequestUpdate(ICS_Object obj, DataRequestGroup group)
        {
            Contract.Requires(obj != null);
            Contract.Requires(group != null);

            // Order matters: preferences are refreshed first, so the format used when results
            // arrive matches the host settings. The formula may be reset, tickers are set, and
            // children join the group before this property's own request.
            GetRelevantMqPreferences();
            if (NeedsResetFormula)
            {
                ResetFormulaBeforeUpdate();
            }

            this.SetTickers();
            foreach (FdsChartProperty fdsChartPropChild in this._state.GetPropertyLibrary().EvaluateBaseProperty(this._children, obj))
                fdsChartPropChild.RequestUpdate(obj, group);
            DataSourceManager.RequestUpdate(GenerateDataSourceParameter(), group);
        }

        public void ProcessUpdate(ICS_Object obj, DataRequestGroup group)
        {
            Contract.Requires(obj != null);
            Contract.Requires(group != null);
            // Children are processed before the parent, mirroring RequestUpdate, so the same group
            // serves both levels.
            foreach (FdsChartProperty fdsChartPropChild in this._state.GetPropertyLibrary().EvaluateBaseProperty(this._children, obj))
                fdsChartPropChild.ProcessUpdate(obj, group);
            DataSourceManager.ProcessUpdate(group);
        }

        public void CancelRT()
        {
            DataSourceManager.CancelRealTimeSubscription();
        }

        private void OnValueUpdated(object sender, ValueUpdatedEventArg args)
        {
            // An empty batch leaves the cached value and the chart untouched.
            if (!args.Value.Any())
            {
                return;
            }
            // Earlier results in the same batch are discarded. Only the last one reaches the
            // chart.
            ResultData resultData = args.Value.Last(); // Work on the newest data
            string curVal = this.ConvertResultToCorrectFormat(resultData);
            this._currentValue = curVal;
            List<ChartAttribute> attributes = this.GetAttributes(curVal);
            this._state.GetPropertyLibrary().RaiseSetPropertiesToFdsChart(attributes);
        }

        private string ConvertResultToCorrectFormat(ResultData result)
        {
            string curVal = string.Empty;
            // NA and empty strings both become an empty display value before any result-type
            // conversion.
            if (result.Value == NA.Val)
            {
                return curVal;
            }

            if (result.Value is string && string.IsNullOrEmpty(result.Value as string))
            {
                return curVal;
            }

            switch (this._definition.ResultType)
            {
                case FdsChartPropertyResultType.String:
                    curVal = result.ValueAs<string>();
                    curVal = FormatResult(curVal);
                    break;

                case FdsChartPropertyResultType.Price:
                    double price = result.ValueAs<double>();
                    curVal = this.ConvertPriceFromDoubleToString(price);
                    break;
                case FdsChartPropertyResultType.Decimal:
                    double decimalVal = result.ValueAs<double>();
                    // Invariant culture is used, so 3.14159 becomes "3.14" whatever the user's
                    // locale.
                    curVal = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0.00}", decimalVal);
                    break;

                case FdsChartPropertyResultType.Integer:
                    int intVal = result.ValueAs<int>();
                    // Invariant culture inserts comma group separators, so 1234567 becomes
                    // "1,234,567".
                    curVal = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0,0}", intVal);
                    break;

                case FdsChartPropertyResultType.Time:
                    DateTime dt = result.ValueAs<DateTime>();
                    // The time arrives in UTC and is shown in Format.TimeZone with the current
                    // culture's long time pattern.
                    dt = dt.NaAwareConvertTimeFromUtc(Format.TimeZone);
                    curVal = dt.ToString("T");
                    break;
                case FdsChartPropertyResultType.Date:
                    curVal = result.ValueAs<string>();
                    DateTime tmpDate;
                    // Parseable dates are reformatted with Format.DateFormat. Unparseable text
                    // other than NA is blanked, and NA itself is blanked afterwards.
                    if (DateTime.TryParse(curVal, out tmpDate))
                    {
                        curVal = tmpDate.ToString(Format.DateFormat);
                    }
                    else if (curVal != NA.Val)
                    {
                        curVal = string.Empty;
                    }
                    break;
                default:
                    // A result type not handled above throws, instead of producing an empty value.
                    throw new NotImplementedException("Invalid result type");
            }
            curVal = (curVal == NA.Val) ? string.Empty : curVal;
            return curVal;
        }
        private string ConvertPriceFromDoubleToString(double price)
        {
            string targetCurrencyIso = this._state.GetIcsChart().CurrencyResolver.FetchRealCurrencyISO(this.Ticker);
            TickerMetadataCache centsCache = this._state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>();
            // Up to six decimals are kept, either for GBP tickers whose metadata cares about pence
            // or for tickers ending in "-FX1". For example, 1.2345678 becomes "1.234568" there and
            // "1.23" otherwise.
            if ((targetCurrencyIso == "GBP" && centsCache.GetMetadata(this.Ticker).CaresAboutPence) || (this.Ticker.EndsWith("-FX1")))
            {
                return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0.######}", price);
            }
            else
            {
                return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0.00}", price);
            }
        }
        #endregion

        protected string FormatResult(string curVal)
        {
            // The value is used as a format string with the same three placeholders as formulas,
            // but the date format is first converted by GetFdsChartDateFormat.
            return string.Format(curVal, Format.DecimalPlaces, GetFdsChartDateFormat(Format.DateFormat), Format.TimeFormat)
                .Replace("#.0F", "#I");
        }
        public static string GetFdsChartDateFormat(string format)
        {
            // Day names change from lowercase to uppercase. Month tokens become lowercase only
            // when no "MMM" is present. For example, "dddd, dd/MM/yyyy" becomes "DDDD,
            // dd/mm/yyyy", while "d MMM yyyy" is unchanged.
            var modFormat = format;

            // FDS chart internally supports different formatter.
            modFormat = modFormat.Replace("dddd", "DDDD");
            // This runs after the "dddd" replacement. The replacement is case-sensitive, so the
            // "DDDD" just written is not matched again.
            modFormat = modFormat.Replace("ddd", "DDD");

            if (!modFormat.Contains("MMM"))
            {
                modFormat = modFormat.Replace("MM", "mm");
                modFormat = modFormat.Replace("M", "m");
            }
            return modFormat;
        }

        private void GetRelevantMqPreferences()
        {
            // This writes into the shared Format object: the time zone only for Time results and
            // the date format only for Date results.
            var format = Format;
            if (format == null)
                return;

            if (_definition.ResultType == FdsChartPropertyResultType.Time)
                format.TimeZone = _state.ServiceProvider.GetServiceOrThrow<IHostSettingsService>().TimeZone;

            if (_definition.ResultType == FdsChartPropertyResultType.Date)
                format.DateFormat = this._state.ServiceProvider.GetServiceOrThrow<IHostSettingsService>().DateFormat.DotNetFormatString;
        }

        private void Update()
        {
            // Send the Removal Message to FDSChart
            this._state.GetPropertyLibrary().RaiseRemovePropertiesFromFdsChart(this.GetAttributes(string.Empty));
            var objs = this._state.GetPropertyReferenceObjects(this);
            DataRequestGroup group = new DataRequestGroup();
            foreach (ICS_Object obj in objs)
            {
                RequestUpdate(obj, group);
            }
            // This blocks until the fetch for the whole group finishes, so ProcessUpdate sees
            // complete data. With no referencing objects, an empty group is still executed.
            this._state.DataFetcher.ExecuteAsync(group).Wait();
            // amerge data
            foreach (ICS_Object obj in objs)
            {
                ProcessUpdate(obj, group);
            }    
        }

        protected virtual DataSourceParameter GenerateDataSourceParameter()
        {
            ContextRelativeDate startDate = this._state.GetIcsChart().StartDate;
            ContextRelativeDate endDate = this._state.GetIcsChart().EndDate;
            FrequencySetting frequency = this._state.GetIcsChart().Frequency;
            // An automatic frequency is replaced by the chart's resolved one, so the data source
            // gets a concrete frequency.
            if (frequency.IsAutomatic())
                frequency = this._state.GetIcsChart().AutomaticFrequency;
            string currency = this._state.GetIcsChart().CurrencyResolver.FetchCurrency;
            return new DataSourceParameter(startDate, endDate, frequency, currency, this._state.GetVarList(), this._state.GetIcsChart().GetDataMapping(true), this._state.GetIcsChart().FillEmptyBins, default(ColorParameters));
        }
        protected void SetTickers()
        {
            string primaryTicker = this._state.GetIcsChart().PrimaryTicker;
            // The relative benchmark comes from the state variable "varREL_BM", and the series
            // ticker from GetSeriesTicker, which is empty here.
            string relBench = this._state.GetVariable("varREL_BM");
            string seriesTicker = GetSeriesTicker();

            DataSourceManager.SetTickers(primaryTicker, relBench, seriesTicker);
        }

        protected virtual string GetSeriesTicker()
        {
            return string.Empty;
        }

        /// <summary>
        /// The formatted Formula is placed into the backed definitions while the initial
        /// definitions are kept. _definition itself is not replaced, so only the new manager sees
        /// this change.
        /// </summary>
        private void ResetFormulaBeforeUpdate()
        {
            var EODdef = Definition.SourceDefinition.EndOfDayDefinition;
            var Intradef = Definition.SourceDefinition.IntradayDefinition;
            EODdef = EODdef.With(backedDefinition: EODdef.InitialDefinition.With(this.Formula));
            Intradef = Intradef.With(backedDefinition: Intradef.InitialDefinition.With(this.Formula));
            var x = Definition.SourceDefinition.With(endOfDay: EODdef, intraday: Intradef);
            this.ParseChildren();
            this.DataSourceManager = new DataSourceManager(x, this._state.ServiceProvider);
        }

        public virtual List<ChartAttribute> GetAttributes(string currentValue)
        {
            // One attribute is produced, with an empty object name, keyed by the current Name.
            // Subclasses may return more.
            return new List<ChartAttribute> { new ChartAttribute
            {
                ObjectName = string.Empty,
                AttributeName = this.Name,
                AttributeValue = currentValue
            } };
        }

        /// <summary>
        /// This also requires that the Data Source Manager be told to update.
        /// </summary>
        public List<ChartAttribute> AddMySelfToChart()
        {
            // This returns the cached value only and does not start a fetch itself.
            return this.GetAttributes(this._currentValue);
        }

        /// <summary>
        /// This also requires that the Data Source Manager be told to cancel realtime updates
        /// </summary>
        public List<ChartAttribute> RemoveMyselfFromChart()
        {
            this.CancelRT();
            // Clearing the cache here means a later AddMySelfToChart sends an empty value until
            // new data arrives.
            this._currentValue = string.Empty; // Clear the actual Value.
            return this.GetAttributes(this._currentValue);
        }

        /// <summary>
        /// Unlike the parameterless overload, _currentValue is kept. Children that no object
        /// references any more are removed recursively, and this property's blank attribute comes
        /// last.
        /// </summary>
        public List<ChartAttribute> RemoveMyselfFromChart(ICS_Object obj)
        {
            this.CancelRT();
            List<ChartAttribute> attrs = new List<ChartAttribute>();
            foreach (FdsChartProperty childProp in this._state.GetPropertyLibrary().EvaluateBaseProperty(this._children, obj))
            {
                if (this._state.GetPropertyReferenceObjects(childProp).Count <= 0)
                    attrs.AddRange(childProp.RemoveMyselfFromChart(obj));
            }
            attrs.AddRange(this.GetAttributes(string.Empty));
            return attrs;
        }

        #region HIDE FROM PROPERTY LIBRARY
        public bool HideFromPropertyLibrary
        {
            get { return this._hideFromPropertyLibrary.Value; }
        }
        public static readonly string HidePropertyName = "HideFromPropertyLibrary";
        private readonly ObservableProperty<bool> _hideFromPropertyLibrary;

        #endregion

        #region XmlWriter
        public void SerializeMe(XmlWriter writer)
        {
            writer.WriteElementString("Name", this.Name);
            // The unformatted formula is saved, so placeholders survive and are filled again by
            // the format in use at load.
            writer.WriteElementString("Formula", this.UnformattedFormula);
            // A custom id is written as its own text, and other id types as their description.
            string idTypeString = this.IdType == FdsChartPropertyIdType.CustomId ? this.CustomId : this.IdType.GetDescription();
            writer.WriteElementString("IdType", idTypeString);
            writer.WriteElementString("LabelType", LabelFileParser.GetLabelResultTypeString(this._definition.ResultType));
        }
        #endregion
    }
}
