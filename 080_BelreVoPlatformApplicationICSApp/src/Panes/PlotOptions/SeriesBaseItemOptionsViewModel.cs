/*
 * Abstract view model behind a series options pane, holding observable state for a series' ticker
 * label, draw style, y-axis type, frequency, currency, composite weightings, composite returns and
 * comparison flag. A derived class calls InitializeFrom with a series proxy to fill the "Supports"
 * flags, the choice lists and the current selections. It later calls ApplyToAsync or
 * ForceApplyToAsync to write the selections back to the series. Each selectable value's
 * ValueChanged is forwarded to a weak-aware public event raised with this view model as sender.
 * Applying compares each selection with the series' current value and starts a setter only for
 * supported options, then joins the started tasks into one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;

using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Application.Dialogs;
using BelreVo.Platform.Application.ICS.Application.Frequency;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// Derived classes must supply SupportsColorOptions and ApplyAsync, and reach color handling
    /// only through the virtual InitColorOptions and ApplyColorOptions hooks.
    /// </summary>
    public abstract class SeriesBaseItemOptionsViewModel : ViewModelBase
    {
        #region Public Fields

        /// <summary>
        /// These strings are the names each observable property or collection is registered under
        /// in the constructor, so change notifications are raised with these values.
        /// </summary>
        public const string TickerPropertyName = "Ticker";
        public const string SupportsDrawStylePropertyName = "SupportsDrawStyle";
        public const string SupportedDrawStylesPropertyName = "SupportedDrawStyles";
        public const string DrawStylePropertyName = "DrawStyle";
        public const string LaunchDrawStyleFormatterCommandPropertyName = "LaunchDrawStyleFormatterCommand";
        public const string SupportsYAxisTypePropertyName = "SupportsYAxisType";
        public const string SupportedYAxisTypesPropertyName = "SupportedYAxisType";
        public const string YAxisTypePropertyName = "YAxisType";
        public const string SupportsFrequencyPropertyName = "SupportsFrequency";
        public const string SupportedFrequenciesPropertyName = "SupportedFrequencies";
        public const string FrequencyPropertyName = "Frequency";
        public const string SupportsCurrencyPropertyName = "SupportsCurrency";
        public const string SupportedCommonCurrenciesPropertyName = "SupportedCommonCurrencies";
        public const string SupportedUncommonCurrenciesPropertyName = "SupportedUncommonCurrencies";
        public const string CurrencyPropertyName = "Currency";
        public const string SupportsCompositeWeightingsPropertyName = "SupportsCompositeWeightings";
        public const string SupportedCompositeWeightingsPropertyName = "SupportedCompositeWeightings";
        public const string CompositeWeightingsPropertyName = "CompositeWeightings";
        public const string SupportsCompositeReturnsPropertyName = "SupportsCompositeReturns";
        public const string SupportedCompositeReturnsPropertyName = "SupportedCompositeReturns";
        public const string CompositeReturnsPropertyName = "CompositeReturns";

		/// <summary>
		/// Read by ApplyToAsyncImpl to decide whether ApplyColorOptions takes part in an apply.
		/// </summary>
		public abstract bool SupportsColorOptions { get; }
		#endregion

		#region Private Fields

		/// <summary>
		/// Registration name for the comparison flag, whose initial value is false.
		/// </summary>
		public const string IsComparisonSeriesPropertyName = "IsComparisonSeries";

		/// <summary>
		/// The observable backing fields are created once in the constructor and never replaced;
		/// only their Value or contents change.
		/// </summary>
		private readonly ObservableProperty<string> _Ticker;
		private readonly ObservableProperty<bool> _SupportsDrawStyle;
		private readonly ObservableCollectionProperty<DisplayDrawStyle> _SupportedDrawStyles;
		private readonly ObservableProperty<DisplayDrawStyle> _DrawStyle;
		private readonly ObservableProperty<ICommand> _LaunchDrawStyleFormatterCommand;
		/// <summary>
		/// Backing store for the public DrawStyleChanged event; the constructor wires it to the
		/// draw style property's ValueChanged.
		/// </summary>
		private readonly WeakAwareEvent<ValueChangedEventArgs<DisplayDrawStyle>> _DrawStyleChanged;
		private readonly ObservableProperty<bool> _SupportsYAxisType;
		private readonly ObservableCollectionProperty<DisplayYAxisType> _SupportedYAxisTypes;
		private readonly ObservableProperty<DisplayYAxisType> _YAxisType;
		private readonly WeakAwareEvent<ValueChangedEventArgs<DisplayYAxisType>> _YAxisTypeChanged;
		private readonly ObservableProperty<bool> _SupportsFrequency;
		private readonly ObservableProperty<bool> _SupportsCurrency;
		private readonly ObservableCollectionProperty<DisplayCurrency> _SupportedCommonCurrencies;
		private readonly ObservableCollectionProperty<DisplayCurrency> _SupportedUncommonCurrencies;
		private readonly ObservableProperty<DisplayCurrency> _Currency;
		private readonly WeakAwareEvent<ValueChangedEventArgs<DisplayCurrency>> _CurrencyChanged;
		private readonly ObservableProperty<bool> _SupportsCompositeWeightings;
		private readonly ObservableCollectionProperty<DisplayCompositeWeightings> _SupportedCompositeWeightings;
		private readonly ObservableProperty<DisplayCompositeWeightings> _CompositeWeightings;
		private readonly WeakAwareEvent<ValueChangedEventArgs<DisplayCompositeWeightings>> _CompositeWeightingsChanged;
		private readonly ObservableProperty<bool> _SupportsCompositeReturns;
		private readonly ObservableCollectionProperty<DisplayCompositeReturns> _SupportedCompositeReturns;
		private readonly ObservableProperty<DisplayCompositeReturns> _CompositeReturns;
		private readonly ObservableProperty<bool> _isComparisonSeries;
		private readonly WeakAwareEvent<ValueChangedEventArgs<DisplayCompositeReturns>> _CompositeReturnsChanged;
		/// <summary>
		/// Replaced with a new selector on every InitializeFrom call and holds null until then.
		/// </summary>
		private readonly ObservableProperty<QuickFrequencyViewModel> _seriesFrequencySelectorViewModel;
		/// <summary>
		/// The constructor guarantees _Model is non-null; _Chart is stored as given, unchecked, and
		/// only passed on to the frequency selector.
		/// </summary>
		private readonly ModelProxy _Model;
		private readonly ChartProxy _Chart;
		#endregion

		#region Ctors

		/// <summary>
		/// Throws ArgumentNullException when model is null; every Supports flag starts as true and
		/// IsComparisonSeries as false, while selections and lists stay empty until InitializeFrom
		/// runs.
		/// </summary>
		public SeriesBaseItemOptionsViewModel(IServiceProvider services, ModelProxy model, ChartProxy chart)
                : base(services)
        {
            if (model == null)
                throw new ArgumentNullException(nameof(model));

            _Model = model;
	        _Chart = chart;

            // Initialize observable properties.
            _Ticker = CreateProperty<string>(TickerPropertyName);
            _SupportsDrawStyle = CreateProperty(SupportsDrawStylePropertyName, true);
            _SupportedDrawStyles = CreateCollection<DisplayDrawStyle>(SupportedDrawStylesPropertyName);
            _DrawStyle = CreateProperty<DisplayDrawStyle>(DrawStylePropertyName);
            _DrawStyleChanged = new WeakAwareEvent<ValueChangedEventArgs<DisplayDrawStyle>>();
            // Re-raising through the weak-aware event makes subscribers see this view model as
            // sender instead of the inner property object.
            _DrawStyle.ValueChanged += (s, e) => _DrawStyleChanged.Invoke(this, e);
            _LaunchDrawStyleFormatterCommand = CreateProperty<ICommand>(LaunchDrawStyleFormatterCommandPropertyName);

            _SupportsYAxisType = CreateProperty(SupportsYAxisTypePropertyName, true);
            _SupportedYAxisTypes = CreateCollection<DisplayYAxisType>(SupportedYAxisTypesPropertyName);
            _YAxisType = CreateProperty<DisplayYAxisType>(YAxisTypePropertyName);
            _YAxisTypeChanged = new WeakAwareEvent<ValueChangedEventArgs<DisplayYAxisType>>();
            _YAxisType.ValueChanged += (s, e) => _YAxisTypeChanged.Invoke(this, e);

            _SupportsFrequency = CreateProperty(SupportsFrequencyPropertyName, true);


            _SupportsCurrency = CreateProperty(SupportsCurrencyPropertyName, true);
            _SupportedCommonCurrencies = CreateCollection<DisplayCurrency>(SupportedCommonCurrenciesPropertyName);
            _SupportedUncommonCurrencies = CreateCollection<DisplayCurrency>(SupportedUncommonCurrenciesPropertyName);
            _Currency = CreateProperty<DisplayCurrency>(CurrencyPropertyName);
            _CurrencyChanged = new WeakAwareEvent<ValueChangedEventArgs<DisplayCurrency>>();
            _Currency.ValueChanged += (s, e) => _CurrencyChanged.Invoke(this, e);

            _SupportsCompositeWeightings = CreateProperty(SupportsCompositeWeightingsPropertyName, true);
            _SupportedCompositeWeightings = CreateCollection<DisplayCompositeWeightings>(SupportedCompositeWeightingsPropertyName);
            _CompositeWeightings = CreateProperty<DisplayCompositeWeightings>(CompositeWeightingsPropertyName);
            _CompositeWeightingsChanged = new WeakAwareEvent<ValueChangedEventArgs<DisplayCompositeWeightings>>();
            _CompositeWeightings.ValueChanged += (s, e) => _CompositeWeightingsChanged.Invoke(this, e);

            _SupportsCompositeReturns = CreateProperty(SupportsCompositeReturnsPropertyName, true);
            _SupportedCompositeReturns = CreateCollection<DisplayCompositeReturns>(SupportedCompositeReturnsPropertyName);
            _CompositeReturns = CreateProperty<DisplayCompositeReturns>(CompositeReturnsPropertyName);
            _CompositeReturnsChanged = new WeakAwareEvent<ValueChangedEventArgs<DisplayCompositeReturns>>();
            _CompositeReturns.ValueChanged += (s, e) => _CompositeReturnsChanged.Invoke(this, e);
            // SupportsComposites is derived from the two composite flags; for example, weightings
            // false and returns true gives true, and only both false gives false.
            _supportsComposites = ComputeProperty(SupportsCompositesPropertyName, () =>
                SupportsCompositeWeightings || SupportsCompositeReturns);
            // The dependencies make the computed value refresh and notify when either composite
            // flag changes, including through the public setters.
            _supportsComposites.AddDependency(this, SupportsCompositeWeightingsPropertyName);
            _supportsComposites.AddDependency(this, SupportsCompositeReturnsPropertyName);

            // Registered under the name of the public property, so notifications match the
            // SeriesFrequencySelector binding path.
            _seriesFrequencySelectorViewModel = CreateProperty<QuickFrequencyViewModel>(nameof(SeriesFrequencySelector));

            _isComparisonSeries = CreateProperty(IsComparisonSeriesPropertyName, false);
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Set by InitializeFrom from the series and chart; ApplyToAsyncImpl delegates frequency
        /// changes to this object's ApplyAsync.
        /// </summary>
        public QuickFrequencyViewModel SeriesFrequencySelector
		{
			get => _seriesFrequencySelectorViewModel.Value;
			private set => _seriesFrequencySelectorViewModel.Value = value;
		}

	    /// <summary>
	    /// Exposes the non-null model passed to the constructor to code in the same assembly.
	    /// </summary>
	    internal ModelProxy Model => _Model;

	    /// <summary>
	    /// Set only by InitializeFrom, which substitutes a resource label when the series ticker is
	    /// null or empty.
	    /// </summary>
	    public string Ticker
        {
            get { return _Ticker.Value; }
            private set { _Ticker.Value = value; }
        }

        public bool SupportsDrawStyle
        {
            get { return _SupportsDrawStyle.Value; }
            protected set { _SupportsDrawStyle.Value = value; }
        }

        public NotifyingReadOnlyObservableCollection<DisplayDrawStyle> SupportedDrawStyles => _SupportedDrawStyles.Value;

        /// <summary>
        /// A null assignment is ignored, so the last non-null choice stays selected and
        /// ValueChanged is not raised for it.
        /// </summary>
        public DisplayDrawStyle DrawStyle
        {
            get { return _DrawStyle.Value; }
            set
            {
                if (value != null)
                {
                    _DrawStyle.Value = value;
                }
            }
        }

        /// <summary>
        /// Built by InitializeFrom for the series it was given; null before that.
        /// </summary>
        public ICommand LaunchDrawStyleFormatterCommand
        {
            get { return _LaunchDrawStyleFormatterCommand.Value; }
            private set { _LaunchDrawStyleFormatterCommand.Value = value; }
        }

        /// <summary>
        /// Handlers are stored in the WeakAwareEvent rather than a plain delegate field.
        /// </summary>
        public event EventHandler<ValueChangedEventArgs<DisplayDrawStyle>> DrawStyleChanged
        {
            add { _DrawStyleChanged.Add(value); }
            remove { _DrawStyleChanged.Remove(value); }
        }

        public bool SupportsYAxisType
        {
            get { return _SupportsYAxisType.Value; }
            protected set { _SupportsYAxisType.Value = value; }
        }

        public NotifyingReadOnlyObservableCollection<DisplayYAxisType> SupportedYAxisTypes => _SupportedYAxisTypes.Value;

        /// <summary>
        /// Like DrawStyle, null assignments are dropped and the previous axis type is kept.
        /// </summary>
        public DisplayYAxisType YAxisType
        {
            get { return _YAxisType.Value; }
            set
            {
                if (value != null)
                {
                    _YAxisType.Value = value;
                }
            }
        }

        public event EventHandler<ValueChangedEventArgs<DisplayYAxisType>> YAxisTypeChanged
        {
            add { _YAxisTypeChanged.Add(value); }
            remove { _YAxisTypeChanged.Remove(value); }
        }

        /// <summary>
        /// Unlike the other flags, no choice list or selection is kept here; frequency state lives
        /// in SeriesFrequencySelector.
        /// </summary>
        public bool SupportsFrequency
        {
            get { return _SupportsFrequency.Value; }
            protected set { _SupportsFrequency.Value = value; }
        }

        public bool SupportsCurrency
        {
            get { return _SupportsCurrency.Value; }
            protected set { _SupportsCurrency.Value = value; }
        }

        public NotifyingReadOnlyObservableCollection<DisplayCurrency> SupportedCommonCurrencies => _SupportedCommonCurrencies.Value;

        public NotifyingReadOnlyObservableCollection<DisplayCurrency> SupportedUncommonCurrencies => _SupportedUncommonCurrencies.Value;

        /// <summary>
        /// Null assignments are ignored, so ApplyToAsyncImpl can read Currency.Id once a currency
        /// has been set.
        /// </summary>
        public DisplayCurrency Currency
        {
            get { return _Currency.Value; }
            set
            {
                if (value != null)
                {
                    _Currency.Value = value;
                }
            }
        }

        public event EventHandler<ValueChangedEventArgs<DisplayCurrency>> CurrencyChanged
        {
            add { _CurrencyChanged.Add(value); }
            remove { _CurrencyChanged.Remove(value); }
        }

        /// <summary>
        /// This setter is public, unlike the protected setters of the other Supports flags;
        /// assigning it also refreshes SupportsComposites through the registered dependency.
        /// </summary>
        public bool SupportsCompositeWeightings
        {
            get { return _SupportsCompositeWeightings.Value; }
            set { _SupportsCompositeWeightings.Value = value; }
        }

        public NotifyingReadOnlyObservableCollection<DisplayCompositeWeightings> SupportedCompositeWeightings => _SupportedCompositeWeightings.Value;

        /// <summary>
        /// Null assignments are ignored, keeping the previous weighting choice.
        /// </summary>
        public DisplayCompositeWeightings CompositeWeightings
        {
            get { return _CompositeWeightings.Value; }
            set
            {
                if (value != null)
                {
                    _CompositeWeightings.Value = value;
                }
            }
        }

        /// <summary>
        /// InitializeFrom sets this to true exactly when the series is not plot-enumerable.
        /// </summary>
        public bool IsComparisonSeries
        {
            get { return _isComparisonSeries.Value; }
            set { _isComparisonSeries.Value = value; }
        }

        public event EventHandler<ValueChangedEventArgs<DisplayCompositeWeightings>> CompositeWeightingsChanged
        {
            add { _CompositeWeightingsChanged.Add(value); }
            remove { _CompositeWeightingsChanged.Remove(value); }
        }

        /// <summary>
        /// Public setter as well; it is the second input to SupportsComposites.
        /// </summary>
        public bool SupportsCompositeReturns
        {
            get { return _SupportsCompositeReturns.Value; }
            set { _SupportsCompositeReturns.Value = value; }
        }

        public NotifyingReadOnlyObservableCollection<DisplayCompositeReturns> SupportedCompositeReturns => _SupportedCompositeReturns.Value;

        /// <summary>
        /// Null assignments are ignored, keeping the previous returns choice.
        /// </summary>
        public DisplayCompositeReturns CompositeReturns
        {
            get { return _CompositeReturns.Value; }
            set
            {
                if (value != null)
                {
                    _CompositeReturns.Value = value;
                }
            }
        }

        public event EventHandler<ValueChangedEventArgs<DisplayCompositeReturns>> CompositeReturnsChanged
        {
            add { _CompositeReturnsChanged.Add(value); }
            remove { _CompositeReturnsChanged.Remove(value); }
        }

        #endregion

        #region Private Fields

        private const string SupportsCompositesPropertyName = "SupportsComposites";
        /// <summary>
        /// Assigned in the constructor through ComputeProperty and recalculated from the two
        /// composite flags.
        /// </summary>
        private readonly ComputedProperty<bool> _supportsComposites;
        public bool SupportsComposites => _supportsComposites.Value;
        #endregion

        #region Methods

        /// <summary>
        /// Called by InitializeFrom after the Supports flags are set and before any selection is
        /// loaded; the base version does nothing.
        /// </summary>
        protected virtual void InitColorOptions(ISeriesColorSetting colorSetting)
        {
            
        }

        /// <summary>
        /// Throws ArgumentNullException for a null series. It sets the support flags first, then
        /// gives the color hook its chance, then loads each option's choices before its current
        /// value.
        /// </summary>
        protected void InitializeFrom(SeriesProxy series)
        {
            if (series == null)
                throw new ArgumentNullException(nameof(series));

            // Determine what view options are supported.
            SeriesMenuInfo menuInfo = series.SeriesMenuInfo;
            // Draw style and currency need both the menu info and the chart type behavior to allow
            // a change; frequency, y-axis and composite flags come from the menu info alone.
            SupportsDrawStyle = menuInfo.SuportsDrawStyle && series.ChartTypeBehavior.CanChangeDrawStyle;
            SupportsCurrency = menuInfo.SupportsChangeCurrency && series.ChartTypeBehavior.CanChangeCurrency;
            SupportsFrequency = menuInfo.SuportsFrequency;
            SupportsYAxisType = menuInfo.SupportsYAxis;
            SupportsCompositeWeightings = menuInfo.SupportsCompositeWeightings;
            SupportsCompositeReturns = menuInfo.SupportsCompositeReturns;

            InitColorOptions(series.ColorSetting);

            // Ticker
            Ticker = series.Ticker;
            // Reading back through the Ticker getter means a null or empty ticker is replaced by
            // the unset-ticker label.
            if (String.IsNullOrEmpty(Ticker))
            {
                Ticker = PlotOptionsResources.SeriesOptionsUnsetTickerLabel;
            }

            // DrawStyle
            _SupportedDrawStyles.Reset(DisplayDrawStyle.SupportedBy(series, Services));
            // The choice list is reset before the current value is assigned, and the null-ignoring
            // setter keeps the old draw style if Current returns null.
            DrawStyle = DisplayDrawStyle.Current(series, Services);
            // The command captures the series, and the chart wrapper is looked up from Services
            // each time the command runs, not when the command is built.
            LaunchDrawStyleFormatterCommand = new StrongRelayCommand(
                () => Services.GetServiceOrThrow<IChartWrapper>()
                              .ObjectAction(series.Name, 
                                  ActionFlags.ACTION_NO_FLAGS, "MENU", "SYS_SERIES_DRAWSTYLE"));

            // YAxisType
            _SupportedYAxisTypes.Reset(DisplayYAxisType.SupportedBy(series));
            // The axis type list is filled from the series just before the current axis type is
            // read.
            YAxisType = DisplayYAxisType.Current(series);

            // Frequency
            SeriesFrequencySelector = QuickFrequencyViewModel.CreateForSeries(series, _Chart, Services);
            
            // Currency
            _SupportedCommonCurrencies.Reset(DisplayCurrency.Common);
            // The common and uncommon currency lists come from fixed sets that do not depend on
            // the series, while the selected currency is read from it.
            _SupportedUncommonCurrencies.Reset(DisplayCurrency.Uncommon);
            Currency = DisplayCurrency.Current(series);

            // Composite Weightings
            _SupportedCompositeWeightings.Reset(DisplayCompositeWeightings.SupportedBy(series));
            // Weighting choices are reset from the series before the current weighting is
            // selected.
            CompositeWeightings = DisplayCompositeWeightings.Current(series);

            // Composite Returns
            _SupportedCompositeReturns.Reset(DisplayCompositeReturns.SupportedBy(series));
            // Returns choices are loaded the same way; afterwards IsComparisonSeries is set to the
            // inverse of series.IsPlotEnumerable.
            CompositeReturns = DisplayCompositeReturns.Current(series);

            //Is Comparison Series
            IsComparisonSeries = !series.IsPlotEnumerable;
        }
        
        /// <summary>
        /// Writes only options whose selection differs from the series' current value.
        /// </summary>
        protected Task ApplyToAsync(SeriesProxy series)
        {
            return ApplyToAsyncImpl(series, false);
        }

        /// <summary>
        /// Writes every supported option even when its selection already matches the series.
        /// </summary>
        protected Task ForceApplyToAsync(SeriesProxy series)
        {
            return ApplyToAsyncImpl(series, true);
        }

        /// <summary>
        /// The series' current values are read for each comparison even when an option is
        /// unsupported. The Supports flag alone decides whether a setter runs. For example, with
        /// forceUpdateValue false, SupportsDrawStyle true and DrawStyle equal to the current style,
        /// no draw style task is added. With forceUpdateValue true, the same case adds one.
        /// </summary>
        private Task ApplyToAsyncImpl(SeriesProxy series, bool forceUpdateValue)
        {
            List<Task> tasks = new List<Task>();
            bool didChangeDrawStyle = forceUpdateValue || DisplayDrawStyle.Current(series, Services) != DrawStyle;
            if (SupportsDrawStyle && didChangeDrawStyle)
                tasks.Add(series.SetDrawStyleAsync(DrawStyle.Id));

            bool didChangeYAxisType = forceUpdateValue || DisplayYAxisType.Current(series) != YAxisType;
            if (SupportsYAxisType && didChangeYAxisType)
                tasks.Add(series.SetAxisAsync(YAxisType.Id));

            // Frequency is not compared here: whenever it is supported, the selector's ApplyAsync
            // is added, with or without forcing.
            if (SupportsFrequency)
                tasks.Add(SeriesFrequencySelector.ApplyAsync());

            // Color options are likewise added without a comparison, but only when the derived
            // class reports SupportsColorOptions.
            if(SupportsColorOptions)
                tasks.Add(ApplyColorOptions());

            bool didChangeCurrency = forceUpdateValue || DisplayCurrency.Current(series) != Currency;
            // The selected currency is written as a new CurrencyInfo built from its Id.
            if (SupportsCurrency && didChangeCurrency)
                tasks.Add(series.SetCurrencyAsync(new CurrencyInfo(Currency.Id)));

            bool didChangeCompositeWeightings = forceUpdateValue || DisplayCompositeWeightings.Current(series) != CompositeWeightings;
            if (SupportsCompositeWeightings && didChangeCompositeWeightings)
                tasks.Add(series.SetCompositeWeightingsAsync(CompositeWeightings.Id));

            bool didChangeCompositeReturns = forceUpdateValue || DisplayCompositeReturns.Current(series) != CompositeReturns;
            if (SupportsCompositeReturns && didChangeCompositeReturns)
                tasks.Add(series.SetCompositeReturnsAsync(CompositeReturns.Id));

            // Each setter was already called when its task was added, so the returned task only
            // waits for all of them; with no supported or changed options, it joins an empty
            // array.
            return Tasks.WhenAll(tasks.ToArray());
        }


        /// <summary>
        /// Default color hook returning Tasks.NoOp; derived classes override it to write their
        /// color settings.
        /// </summary>
        protected virtual Task ApplyColorOptions()
        {
            return Tasks.NoOp;
        }

        /// <summary>
        /// Applies the configured options to the selected series.
        /// </summary>
        public abstract Task ApplyAsync();
        #endregion
    }
}
