/*
 * Exposes settings for binding by reading and writing through two stores. Table-search keywords
 * live on a DMBHO instance, while formula adjustment, factor and export activation go through a
 * LinkLibWrapper handed to the base class. The keywords are kept as one comma-separated string and
 * split into a trimmed list on each read of TableSearchKeywords. RestoreTableModeSettings puts the
 * table-search flags and keywords back to their defaults.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows.Input;
using EvtaTra;
using EvtaTra.Utilities;
using DMUtilities;
using BelreVo.SDM.BeldeRix;
using SDMUtilities.Models;
using SDMUtilities.Utilities;
using SHDocVw;
using String = System.String;
using Logger = EvtaTra.Utilities.Logger;

namespace BelreVo.SDM.WPF.ViewModels.Specialized
{
    /// <summary>
    /// This class controls the data binding to the actual XLINK Settings storage media.
    /// </summary>
    public class SettingsViewModel : XLinkSettings
    {
        private readonly DMBHO _dmbho;
        public readonly LinkLibWrapper LinkLibSettingAccesor;

        /// <summary>
        /// Do not invoke this constructor in production code. Use injection instead.
        /// </summary>
        public SettingsViewModel()
            : base(new LinkLibWrapper())
        {
            _dmbho = new DMBHO();
            _dmbho.Init(null, 0);
            // Taken from the base storage with as, so it is null if that storage is not a
            // LinkLibWrapper; the formula and export properties read and write through it.
            LinkLibSettingAccesor = XLinkSettingStorage as LinkLibWrapper;
        }

        /// <summary>
        /// Rebuilt from the stored string on every read, so edits to the returned collection are
        /// not written back.
        /// </summary>
        public ObservableCollection<string> TableSearchKeywords => ConvertStringToKeywords(TableSearchKeywordsString);

        public string TableSearchKeywordsString
        {
            get => _dmbho.TableSearches;
            set
            {
                _dmbho.TableSearches = value;
                OnPropertyChanged("TableSearchKeywordsString");
            }
        }

        public bool ShouldActivateTargetAppOnExport
        {
            // Stored as a number where 2 means off. True is written as 1, and any stored value
            // other than 2 reads as true.
            get => LinkLibSettingAccesor.ActivateTargetAppOnExport != (Int16)2;
            set => LinkLibSettingAccesor.ActivateTargetAppOnExport = value ? (Int16)1 : (Int16)2;
        }

        public string FormulaAdjustment
        {
            get => LinkLibSettingAccesor.AdjustmentXL;
            set
            {
                LinkLibSettingAccesor.AdjustmentXL = value;
                OnPropertyChanged("FormulaAdjustment");
            }
        }

        public string FormulaFactor
        {
            get => LinkLibSettingAccesor.Factor;
            set
            {
                LinkLibSettingAccesor.Factor = value;
                OnPropertyChanged("FormulaFactor");
            }
        }

        /// <summary>
        /// Splits on commas, drops blank entries and trims the rest, so "Total, , Revenue ," gives
        /// Total and Revenue.
        /// </summary>
        private ObservableCollection<String> ConvertStringToKeywords(String value)
        {
            if (String.IsNullOrEmpty(value))
                return new ObservableCollection<String>();

            var array = value.Split(new [] {","}, StringSplitOptions.RemoveEmptyEntries);
            var keywords = new ObservableCollection<String>();
            foreach (var item in array)
            {
                if (!string.IsNullOrWhiteSpace(item))
                {
                    keywords.Add(item.Trim());
                }
            }

            return keywords;
        }
        public ICommand RestoreTableModeSettingsCommand => new RelayCommand(RestoreTableModeSettings);

        public void RestoreTableModeSettings(object o = null)
        {
            UsageLogger.Log(SdmUsageEvent.DefaultSearchCriteria);
            AttemptNumeric = false;
            ShouldSearchTableWithKeywords = false;
            ShouldOnlySearchTableWithTwoOrMoreRows = true;
            LinkTableText = false;
            // The defaults are joined with ", ", which ConvertStringToKeywords splits and trims
            // back into separate keywords.
            TableSearchKeywordsString = GetStringFromArray(DMConstants.DefaultTableSearches);
        }

        /// <summary>
        /// A null array makes string.Join throw; that is logged and an empty string is returned.
        /// </summary>
        private string GetStringFromArray(string[] stringArray)
        {
            try
            {
                return string.Join(", ", stringArray);
            }
            catch (Exception exception)
            {
                Logger.LogError("Failed to convert array to string ", exception);
                return string.Empty;
            }
           
        }
    }
}
