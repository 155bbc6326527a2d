/*
 * Backs the display-and-system settings tab. The constructor copies the current boolean options,
 * stylesheet, primary y-axis side and data cache settings from the controller state and the
 * developer tools service into local state that the tab edits. Boolean options live in one
 * dictionary keyed by the name constants below. EndEdit is the commit step: it logs which values
 * differ from the stored state, flags cache changes on the shared options object, then writes
 * every value back. It touches the cache service only when developer tools are enabled, and
 * validation reports an error only for a negative cache duration.
 */
using BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.InputMasks;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.Logging;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ApplicationSettings
{
    public class DisplayAndSystemTabViewModel : ViewModelBase, IDataErrorInfo, ITabViewModel, IEditableObject
    {
        /// <summary>
        /// These constants are the keys of the boolean settings map; the last two are instead
        /// property names passed to CreateProperty.
        /// </summary>
        public const string ShowGapName = "ShowGap";

        public const string ExpandLeftHandPaneName = "ExpandLeftHandPane";

        public const string ShowGraphsInTabName = "ShowGraphsInTab";

        public const string PromptToSaveName = "PromptToSave";

        public const string UpgradeRealTimeName = "UpgradeRealTime";

        public const string EnableCacheName = "EnableCache";

        /// <summary>
        /// Matched against the column name in the validation indexer, so it must equal the
        /// CacheDuration property name.
        /// </summary>
        public const string CacheDurationName = "CacheDuration";

        public const string SnapDrawingToolsToSeries = nameof(SnapDrawingToolsToSeries);

        public const string CreateNewTabWhenActiveIsLocked = nameof(CreateNewTabWhenActiveIsLocked);

        public const string OpenUserDefaultChart = nameof(OpenUserDefaultChart);

        public const string PeriodButtonResetsEndDateToLatest = nameof(PeriodButtonResetsEndDateToLatest);

        public const string StyleSheetPropertyName = nameof(StyleSheet);

        public const string PrimaryYAxisPositionPropertyName = nameof(PrimaryYAxisPosition);

        /// <summary>
        /// Holds the edited values; the stored state is left unchanged until EndEdit copies these
        /// entries back.
        /// </summary>
        private readonly IDictionary<string, bool> _booleanSettingsMap = new Dictionary<string, bool>();

        private readonly ObservableProperty<FilePathInfo> _styleSheet;

        private readonly ObservableProperty<YAxisPosition> _primaryYAxisPosition;

        private readonly ControllerStateWrapper _stateWrapper;

        private readonly IDeveloperToolService _developerToolsService;

        private readonly ApplicationOptionsInfo _appInfo;

        /// <summary>
        /// Start values captured at construction so EndEdit can tell whether cache mode or duration
        /// was changed in this dialog.
        /// </summary>
        private readonly bool _startIsCacheEnabled;

        private readonly int _startCacheDuration;

        private readonly RelayCommand _launchOpenFileDialog;

        private readonly IInputMask _positiveIntsMask;

        public DisplayAndSystemTabViewModel(ControllerStateWrapper stateWrapper, IServiceProvider provider, ApplicationOptionsInfo appInfo)
            : base(provider)
        {
            _appInfo = appInfo;
            _developerToolsService = provider.GetServiceOrThrow<IDeveloperToolService>();
            _booleanSettingsMap[ShowGapName] = stateWrapper.ShowGap;
            _booleanSettingsMap[ExpandLeftHandPaneName] = stateWrapper.OpenLHPByDefault;
            _booleanSettingsMap[ShowGraphsInTabName] = stateWrapper.ShowGraphsInTab;
            _booleanSettingsMap[PromptToSaveName] = stateWrapper.PromptToSave;
            // Reads as true only for CacheMode.ENABLED; any other mode shows as disabled.
            _booleanSettingsMap[EnableCacheName] = _developerToolsService.DataCacheMode == ICS_Data_Fetcher.CacheMode.ENABLED;
            _booleanSettingsMap[SnapDrawingToolsToSeries] = stateWrapper.SnapDrawingToolsToSeries;
            _booleanSettingsMap[CreateNewTabWhenActiveIsLocked] = stateWrapper.CreateNewTabWhenActiveIsLocked;
            _booleanSettingsMap[OpenUserDefaultChart] = stateWrapper.OpenUserDefaultChartOnStartup;
            _booleanSettingsMap[PeriodButtonResetsEndDateToLatest] = stateWrapper.PeriodButtonResetsEndDateToLatest;
            // Set before the snapshot at the end of the constructor, so the starting duration
            // equals the service's value.
            CacheDuration = _developerToolsService.DataCacheTime;
            _styleSheet = CreateProperty(StyleSheetPropertyName, stateWrapper.Styleset);
            _primaryYAxisPosition = CreateProperty(PrimaryYAxisPositionPropertyName, stateWrapper.PrimaryYAxisPosition);

            // Created with no CanExecute delegate, so the command is always enabled.
            _launchOpenFileDialog = new RelayCommand(LaunchChooseStylesetDialog);

            _positiveIntsMask = new Application.InputMasks.PositiveIntegerMask();
            _stateWrapper = stateWrapper;
            // Taken after the map is filled, so it matches the value the tab first shows.
            _startIsCacheEnabled = _booleanSettingsMap[EnableCacheName];
            _startCacheDuration = CacheDuration;
        }

        private void LaunchChooseStylesetDialog()
        {
            var stylesetsServices = this.Services.GetServiceOrThrow<IStylesetsServices>();
            FilePathInfo file = stylesetsServices.ChooseStyleset();
            // An empty result means no file was chosen, and the current stylesheet is kept.
            if (FilePathInfo.Empty == file)
            {
                return;
            }

            this.StyleSheet = file;
        }

        /// <summary>
        /// Returns the dictionary itself rather than a copy, so readers see current values.
        /// </summary>
        public IEnumerable<KeyValuePair<string, bool>> BooleanSettingsMap
        {
            get
            {
                return _booleanSettingsMap;
            }
        }

        public FilePathInfo StyleSheet
        {
            get
            {
                return _styleSheet.Value;
            }
            set
            {
                _styleSheet.Value = value;
            }
        }

        public IEnumerable<YAxisPosition> PrimaryYAxisPositionChoices
        {
            get
            {
                // Builds a new two-item array on each read, offering only Left and Right.
                return new YAxisPosition[] { YAxisPosition.Left, YAxisPosition.Right };
            }
        }

        public YAxisPosition PrimaryYAxisPosition
        {
            get
            {
                return _primaryYAxisPosition.Value;
            }
            set
            {
                _primaryYAxisPosition.Value = value;
            }
        }

        /// <summary>
        /// Plain auto property with no change notification; its range is checked only through the
        /// indexer.
        /// </summary>
        public int CacheDuration { get; set; }

        /// <summary>
        /// Example: with CacheDuration at -1, asking for "CacheDuration" returns the error message;
        /// 0 is valid, and any other column name yields an empty string.
        /// </summary>
        public string this[string columnName]
        {
            get
            {
                if (columnName.Equals(CacheDurationName) && CacheDuration < 0)
                {
                    return ApplicationSettingsDialogStrings.CacheDurationErrorMessage;
                }

                return string.Empty;
            }
        }

        public string Error
        {
            // Null means no object-level error; all checks are per column.
            get { return null; }
        }

        /// <summary>
        /// Nothing to capture here, since the constructor already holds local copies of every
        /// value.
        /// </summary>
        public void BeginEdit()
        {
        }

        public bool DeveloperToolsEnabled
        {
            get
            {
                return EnvironmentFlag.AreDeveloperToolsEnabled;
            }
        }

        private void LogChangedSettings()
        {
            // The entry is built inside a delegate handed to the logging helper.
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "DaSSettingsChanged", () =>
            {
                dynamic dynamicEntry = new System.Dynamic.ExpandoObject();

                // Each field is null when unchanged, otherwise the new value; for example, stored
                // ShowGap true and map value false give ShowPlotGaps = false.
                dynamicEntry.ShowPlotGaps = (_stateWrapper.ShowGap == _booleanSettingsMap[ShowGapName]) ? null : (bool?)_booleanSettingsMap[ShowGapName];
                dynamicEntry.OpenLHPByDefault = (_stateWrapper.OpenLHPByDefault == _booleanSettingsMap[ExpandLeftHandPaneName]) ? null : (bool?)_booleanSettingsMap[ExpandLeftHandPaneName];
                dynamicEntry.ShowGraphsInTab = (_stateWrapper.ShowGraphsInTab == _booleanSettingsMap[ShowGraphsInTabName]) ? null : (bool?)_booleanSettingsMap[ShowGraphsInTabName];
                dynamicEntry.PromptToSave = (_stateWrapper.PromptToSave == _booleanSettingsMap[PromptToSaveName]) ? null : (bool?)_booleanSettingsMap[PromptToSaveName];
                dynamicEntry.SnapDrawingToolsToSeries = (_stateWrapper.SnapDrawingToolsToSeries == _booleanSettingsMap[SnapDrawingToolsToSeries]) ? null : (bool?)_booleanSettingsMap[SnapDrawingToolsToSeries];
                dynamicEntry.CreateNewTabWhenActiveIsLocked = (_stateWrapper.CreateNewTabWhenActiveIsLocked == _booleanSettingsMap[CreateNewTabWhenActiveIsLocked]) ? null : (bool?)_booleanSettingsMap[CreateNewTabWhenActiveIsLocked];
                dynamicEntry.OpenUserDefaultChartOnStartup = (_stateWrapper.OpenUserDefaultChartOnStartup == _booleanSettingsMap[OpenUserDefaultChart]) ? null : (bool?)_booleanSettingsMap[OpenUserDefaultChart];
                dynamicEntry.PeriodButtonResetsEndDateToLatest = (_stateWrapper.PeriodButtonResetsEndDateToLatest == _booleanSettingsMap[PeriodButtonResetsEndDateToLatest]) ? null : (bool?)_booleanSettingsMap[PeriodButtonResetsEndDateToLatest];
                // The axis side is logged by its enum name, and is null when unchanged.
                dynamicEntry.PrimaryYAxisPosition = _stateWrapper.PrimaryYAxisPosition == PrimaryYAxisPosition ? null : PrimaryYAxisPosition.ToString();

                // Treats the ExpandoObject as a dictionary to scan its members, returning null
                // when every field is null, meaning nothing changed.
                return (Enumerable.Any(((IDictionary<string, object>)dynamicEntry).Values, value => value != null)) ? dynamicEntry : null;
            });
        }

        public void EndEdit()
        {
            // Must run before the write-back below, because it compares the map against the stored
            // state; afterwards every field would match and nothing would be reported.
            LogChangedSettings();

            // Compares against the construction snapshot rather than the service, so these flags
            // are set even when developer tools are off.
            _appInfo.CacheModeChanged = !(_startIsCacheEnabled == _booleanSettingsMap[EnableCacheName]);
            _appInfo.CacheTTLChanged = !(_startCacheDuration == CacheDuration);
            // Chained assignment stores the same value on both the options object and the stored
            // state.
            _appInfo.ShowPlotGaps = _stateWrapper.ShowGap = _booleanSettingsMap[ShowGapName];
            _stateWrapper.OpenLHPByDefault = _booleanSettingsMap[ExpandLeftHandPaneName];
            _stateWrapper.ShowGraphsInTab = _booleanSettingsMap[ShowGraphsInTabName];
            _stateWrapper.PromptToSave = _booleanSettingsMap[PromptToSaveName];
            _appInfo.SnapDrawingToolsToSeries = _stateWrapper.SnapDrawingToolsToSeries = _booleanSettingsMap[SnapDrawingToolsToSeries];
            _stateWrapper.CreateNewTabWhenActiveIsLocked = _booleanSettingsMap[CreateNewTabWhenActiveIsLocked];
            _stateWrapper.OpenUserDefaultChartOnStartup = _booleanSettingsMap[OpenUserDefaultChart];
            _stateWrapper.PeriodButtonResetsEndDateToLatest = _booleanSettingsMap[PeriodButtonResetsEndDateToLatest];
            _stateWrapper.Styleset = _styleSheet.Value;

            _stateWrapper.Styleset = StyleSheet;

            _stateWrapper.PrimaryYAxisPosition = PrimaryYAxisPosition;

            // Without developer tools, cache edits only set the change flags above and leave the
            // service's mode and time as they were.
            if (DeveloperToolsEnabled)
            {
                _developerToolsService.DataCacheMode = _booleanSettingsMap[EnableCacheName] ? ICS_Data_Fetcher.CacheMode.ENABLED : ICS_Data_Fetcher.CacheMode.DISABLED;
                _developerToolsService.DataCacheTime = CacheDuration;
            }
        }

        /// <summary>
        /// Leaves the stored state as it was, since values are written back only in EndEdit.
        /// </summary>
        public void CancelEdit()
        {
        }

        public string Name { get { return ApplicationSettingsDialogStrings.DisplayAndSystemTabName; } }

        /// <summary>
        /// The same mask instance is returned on every read, created once in the constructor.
        /// </summary>
        public IInputMask PositiveIntsMask
        {
            get
            {
                return _positiveIntsMask;
            }
        }

        public ICommand LaunchOpenFileDialogCommand
        {
            get
            {
                return _launchOpenFileDialog;
            }
        }
    }
}
