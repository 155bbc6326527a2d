/*
 * Groups the choices for how an application handles unavailable values into option view models,
 * all tied to one registry location built from the application name. Four options share the same
 * path and differ only in label, string argument and default flag. The custom option also gets a
 * second path for its custom text. Every option receives the static DialogEvents object, through
 * which MainDialog raises load, cancel, save, restore-defaults and close. Each property setter
 * raises a change notification so that bindings pick up replaced options.
 */
using BelreVo.Utilities.Atlas;
using System;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    public class GlobalNaViewModel : ViewModelBase
    {
        private ApwStringRegistryElementViewModel _defaultOption;
        private ApwStringRegistryElementViewModel _nothingOption;
        /// <summary>
        /// Exposed for the view to bind to. The nothing option is created whether or not this flag
        /// is true.
        /// </summary>
        private bool _enableNothingOption;
        private ApwStringRegistryElementViewModel _zeroOption;
        private ApwStringRegistryElementViewModel _blankOption;
        private ApwCustomStringRegistryElementViewModel _customOption;
        private string _appName;

        public ApwStringRegistryElementViewModel DefaultOption
        {
            get { return _defaultOption; }
            private set
            {
                _defaultOption = value;
                OnPropertyChanged("DefaultOption");
            }
        }
        
        public ApwStringRegistryElementViewModel NothingOption
        {
            get { return _nothingOption; }
            set
            {
                _nothingOption = value;
                OnPropertyChanged("NothingOption");
            }
        }

        public bool EnableNothingOption
        {
            get { return _enableNothingOption; }
            set
            {
                _enableNothingOption = value;
                OnPropertyChanged("EnableNothingOption");
            }
        }

        public ApwStringRegistryElementViewModel ZeroOption
        {
            get { return _zeroOption; }
            set
            {
                _zeroOption = value;
                OnPropertyChanged("ZeroOption");
            }
        }

        public ApwStringRegistryElementViewModel BlankOption
        {
            get { return _blankOption; }
            set
            {
                _blankOption = value;
                OnPropertyChanged("BlankOption");
            }
        }

        public ApwCustomStringRegistryElementViewModel CustomOption
        {
            get { return _customOption; }
            set
            {
                _customOption = value;
                OnPropertyChanged("CustomOption");
            }
        }

        public string AppName {
            get
            {
                return _appName;
            }
            set
            {
                _appName = value;
                OnPropertyChanged("AppName");
            }
        }

        public GlobalNaViewModel(string appName, bool shouldEnableNothingOption)
        {
            // Must be assigned first, because every registry path below is formatted from AppName.
            AppName = appName;
            EnableNothingOption = shouldEnableNothingOption;
            // {0} appears twice, so appName "Excel" yields
            // APW\apwSettings\Excel\ExcelGlobalNAHandling. Only this option is constructed with
            // true as its default flag.
            DefaultOption = new ApwStringRegistryElementViewModel(
                Properties.Resources.GlobalNaControl_DefaultNAOption, String.Format(@"APW\apwSettings\{0}\{0}GlobalNAHandling", AppName), "_null", true, 
                SettingsManagerViewModel.DialogEvents, null);

            // "N" here, "Z" and "B" below, and "_null" above are the string arguments that tell
            // apart the options sharing this path.
            NothingOption = new ApwStringRegistryElementViewModel(
                Properties.Resources.GlobalNaControl_NothingOption, String.Format(@"APW\apwSettings\{0}\{0}GlobalNAHandling", AppName), "N", false,
                SettingsManagerViewModel.DialogEvents, null);

            ZeroOption = new ApwStringRegistryElementViewModel(
                Properties.Resources.GlobalNaControl_ZeroOption, String.Format(@"APW\apwSettings\{0}\{0}GlobalNAHandling", AppName), "Z", false,
                SettingsManagerViewModel.DialogEvents, null);

            BlankOption = new ApwStringRegistryElementViewModel(
                Properties.Resources.GlobalNaControl_BlankOption, String.Format(@"APW\apwSettings\{0}\{0}GlobalNAHandling", AppName), "B", false, 
                SettingsManagerViewModel.DialogEvents, null);

            // Takes two paths: the shared handling path and a separate one ending in
            // GlobalNAHandlingCustomText, e.g.
            // APW\apwSettings\Excel\ExcelGlobalNAHandlingCustomText.
            CustomOption = new ApwCustomStringRegistryElementViewModel(
                Properties.Resources.GlobalNaControl_CustomOption, String.Format(@"APW\apwSettings\{0}\{0}GlobalNAHandling", AppName), 
                String.Format(@"APW\apwSettings\{0}\{0}GlobalNAHandlingCustomText", AppName), false,
                SettingsManagerViewModel.DialogEvents, null);

        }
    }
}
