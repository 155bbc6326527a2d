/*
 * Backs a price settings tab covering split adjustment, spinoff adjustment, up/down series colors
 * and the default draw style. The constructor copies the wrapper's values into working fields and
 * a two-entry bool map, and the bindings edit only those copies. EndEdit first logs the values
 * that differ from the wrapper, then writes every working value back and flags a chart refetch
 * when the split, spinoff or color setting differs from its starting value. BeginEdit and
 * CancelEdit do nothing, so cancelling leaves the wrapper as it was.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Dynamic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Interop.WelleDorUnicode;
using DrawStyle = BelreVo.Interop.WelleDor.DrawStyle;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ApplicationSettings
{
    internal class PriceOptionsTabViewModel : ITabViewModel, INotifyPropertyChanged
    {
        /// <summary>
        /// Keys of _boolSettingsMap; the constructor adds exactly these two entries, and the other
        /// members look the flags up by these names.
        /// </summary>
        public static readonly string SpinOffAdjustmentName = "SpinoffAdjustment";
        public static readonly string UpDownColorName = "UpDownColors";

        /// <summary>
        /// Sets the order of the draw styles offered in DrawStyles; only these three have display
        /// strings.
        /// </summary>
        private static readonly IEnumerable<DrawStyle> DefaultDrawStyles = new List<DrawStyle>
                                                                            {
                                                                                DrawStyle.FC_DRAW_OHLC,
                                                                                DrawStyle.FC_DRAW_LINE,
                                                                                DrawStyle.FC_DRAW_CANDLE,
                                                                            };
        /// <summary>
        /// Maps each offered draw style to its display text, and SelectedDrawStyle converts both
        /// ways through it, so the current style must be one of these keys or the getter throws
        /// KeyNotFoundException.
        /// </summary>
        private static readonly IDictionary<DrawStyle, string> DrawStyleToStringMapping = new Dictionary<DrawStyle, string>
                                                                                              {
                                                                                                  { DrawStyle.FC_DRAW_OHLC, ApplicationSettingsDialogStrings.OHLC },
                                                                                                  { DrawStyle.FC_DRAW_LINE, ApplicationSettingsDialogStrings.Line },
                                                                                                  { DrawStyle.FC_DRAW_CANDLE, ApplicationSettingsDialogStrings.Candlestick }
                                                                                              };

        /// <summary>
        /// Every value of the enum, computed once and shared by all instances.
        /// </summary>
        private static readonly IEnumerable<SplitAdjustmentOptions> DefaultSplitOptions = typeof(SplitAdjustmentOptions).GetEnumValues()
                                                                                                                 .Cast<SplitAdjustmentOptions>().ToList();

        private readonly ControllerStateWrapper _wrapper;
        private readonly ApplicationOptionsInfo _appInfo;
        /// <summary>
        /// Starting values, kept so EndEdit can decide whether a chart refetch is needed.
        /// </summary>
        private readonly SplitAdjustmentOptions _startSplitAdjOption;
        private readonly bool _startSpinOffOption;
        private readonly bool _startSeriesColor;
        /// <summary>
        /// Working copies of the spinoff and up/down color flags, keyed by the two name constants.
        /// </summary>
        private readonly IDictionary<string, bool> _boolSettingsMap = new Dictionary<string, bool>();

        private DrawStyle _selectedDrawStyle;
        private SplitAdjustmentOptions _selectedSplitOption;

        public PriceOptionsTabViewModel(ControllerStateWrapper wrapper, ApplicationOptionsInfo appInfo)
        {
            if (wrapper == null || appInfo == null)
            {
                // The check runs before any field is set, so a null argument leaves no partly
                // built instance.
                throw new System.ArgumentNullException();
            }

            _appInfo = appInfo;
            // Each chained assignment fills both the starting snapshot and the working value from
            // the wrapper.
            _startSplitAdjOption = _selectedSplitOption = wrapper.SplitAdjustment;
            _startSpinOffOption = _boolSettingsMap[SpinOffAdjustmentName] = wrapper.Spinoff;
            _startSeriesColor = _boolSettingsMap[UpDownColorName] = wrapper.SeriesColors;
            _selectedDrawStyle = (DrawStyle)wrapper.DrawStyle;
            _wrapper = wrapper;
        }

        public bool DefaultPriceUpDownEnabled
        {
            get { return _boolSettingsMap[UpDownColorName]; }
            set
            {
                _boolSettingsMap[UpDownColorName] = value;
                // Only this setter raises PropertyChanged; the draw style and split option setters
                // don't notify.
                OnPropertyChanged();
            }
        }

        public IEnumerable<KeyValuePair<string, bool>> BooleanSettingsMap
        {
            get { return _boolSettingsMap; }
        }

        public string SelectedDrawStyle
        {
            get { return DrawStyleToStringMapping[_selectedDrawStyle]; }
            set
            {
                // A null or empty selection is ignored, and the previous draw style is kept.
                if (string.IsNullOrEmpty(value))
                {
                    return;
                }

                _selectedDrawStyle = DrawStyleToStringMapping.ReverseLookup(value);
            }
        }

        public IEnumerable<string> DrawStyles
        {
            // Yields display strings in DefaultDrawStyles order: the OHLC, line and candlestick
            // texts.
            get { return DefaultDrawStyles.Select(n=> DrawStyleToStringMapping[n]); }
        }

        public IEnumerable<SplitAdjustmentOptions> SplitOptions
        {
            get { return DefaultSplitOptions; }
        }

        public SplitAdjustmentOptions SelectedSplitOption
        {
            get { return _selectedSplitOption; }
            set { _selectedSplitOption = value; }
        }

        public void BeginEdit()
        {
            // There's nothing to do.
        }

        private void LogChangedSettings()
        {
            LogUsageUtilities.TryLogAsJsonValue<object>(LoggingConstants.UsageLogging, "PriceSettingsChanged",
                () =>
                {
                    dynamic settings = new ExpandoObject();
                    // Each entry is null when it matches the wrapper and holds the new value
                    // otherwise; for example, wrapper Spinoff false with working value true gives
                    // Spinoff = true, while an unchanged split option gives null.
                    settings.SplitAdjustment = _wrapper.SplitAdjustment != _selectedSplitOption ? _selectedSplitOption.ToString() : null;
                    settings.Spinoff = _wrapper.Spinoff == _boolSettingsMap[SpinOffAdjustmentName] ? null : (bool?)_boolSettingsMap[SpinOffAdjustmentName];
                    settings.UseUpDownColor = _wrapper.SeriesColors == _boolSettingsMap[UpDownColorName] ? null : (bool?)_boolSettingsMap[UpDownColorName];
                    settings.DefaultPriceDrawstyle = _wrapper.DrawStyle != (int)_selectedDrawStyle ? _selectedDrawStyle.ToString() : null;
                    // If we are not chainging anything, don't log.
                    return ((IDictionary<string, object>)settings).Values.Any(value => value != null) ? settings : null;
                });
        }

        public void EndEdit()
        {
            // Must run before the write-back below, because it compares against the wrapper's
            // current values; afterwards every field would match and nothing would be logged.
            LogChangedSettings();
            _wrapper.SplitAdjustment = _selectedSplitOption;
            _wrapper.Spinoff = _boolSettingsMap[SpinOffAdjustmentName];
            _wrapper.SeriesColors = _boolSettingsMap[UpDownColorName];
            // The wrapper stores the draw style as an int, so the enum is cast back.
            _wrapper.DrawStyle = (int)_selectedDrawStyle;
            // Compares against the starting snapshot, not the wrapper, and leaves out the draw
            // style; changing only the draw style keeps RequiresChartRefetch false, while flipping
            // the color flag sets it true.
            _appInfo.RequiresChartRefetch = _startSeriesColor != _boolSettingsMap[UpDownColorName] ||
                                            _startSplitAdjOption != _selectedSplitOption ||
                                            _startSpinOffOption != _boolSettingsMap[SpinOffAdjustmentName];
        }

        public void CancelEdit()
        {
            // There's nothing to do
        }

        public string Name
        {
            get { return ApplicationSettingsDialogStrings.PriceOptionsTabName; }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// When a property setter calls this without arguments, the compiler fills in that
        /// property's name, such as DefaultPriceUpDownEnabled.
        /// </summary>
        protected virtual void OnPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            // Copying the handler first means a subscriber removed between the null check and the
            // call can't cause a null reference.
            var handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
