/*
 * Holds an editable snapshot of the settings for a settings window. The constructor copies each
 * value from the shared SettingsViewModel, plus a copy of the shared favourite-site list, into
 * local properties. Edits stay local until WriteToSettingStorage pushes them back and reloads the
 * shared list from the edited copy. Formula adjustment and factor are trimmed and never null, and
 * IsValidAdjustment checks the adjustment's form. At least one favourite-site row is present after
 * construction.
 */
using System;
using System.Windows.Input;
using EvtaTra.Utilities;
using DMUtilities;
using BelreVo.SDM.WPF.Model.General;

namespace BelreVo.SDM.WPF.ViewModels.Specialized
{
    public class SettingsWindowViewModel : ViewModelBase
    {


        private string _formulaAdjustment;
        public string FormulaAdjustment
        {
            get => _formulaAdjustment;
            set
            {
                // Null becomes an empty string and other values are trimmed, so neither
                // IsValidAdjustment nor the value written back sees surrounding whitespace.
                _formulaAdjustment = value == null ? "" : value.Trim();
                OnPropertyChanged("FormulaAdjustment");
            }
        }

        private string _factor;
        public string Factor
        {
            get => _factor;
            set
            {
                // Same normalisation as FormulaAdjustment: null becomes empty, and other values
                // are trimmed.
                _factor = value == null ? "" : value.Trim();
                OnPropertyChanged("Factor");
            }
        }

        private bool _shouldAdvanceCursor;
        public bool ShouldAdvanceCursor
        {
            get => _shouldAdvanceCursor;
            set
            {
                _shouldAdvanceCursor = value;
                OnPropertyChanged("ShouldAdvanceCursor");
            }
        }
        private bool _shouldActivateDestinationApplication;
        public bool ShouldActivateDestinationApplication
        {
            get => _shouldActivateDestinationApplication;
            set
            {
                _shouldActivateDestinationApplication = value;
                OnPropertyChanged("ShouldActivateDestinationApplication");
            }
        }
        private bool _shouldAlwaysReplaceCellContent;
        public bool ShouldAlwaysReplaceCellContent
        {
            get => _shouldAlwaysReplaceCellContent;
            set
            {
                _shouldAlwaysReplaceCellContent = value;
                OnPropertyChanged("ShouldAlwaysReplaceCellContent");
            }
        }

        private bool _shouldUseBelreVoDefaultSdmHomepage;
        public bool ShouldUseBelreVoDefaultSdmHomepage
        {
            get => _shouldUseBelreVoDefaultSdmHomepage;
            set
            {
                _shouldUseBelreVoDefaultSdmHomepage = value;
                OnPropertyChanged("ShouldUseBelreVoDefaultSdmHomepage");
            }
        }

        /// <summary>
        /// Holds a copy of the shared list, so rows can be added or edited here without touching
        /// the shared instance until WriteToSettingStorage.
        /// </summary>
        private FavoriteSites _favoriteSites;
        public FavoriteSites FavoriteSites
        {
            get => _favoriteSites;
            set
            {
                _favoriteSites = value;
                OnPropertyChanged("FavoriteSites");
            }
        }

        private string _customHomepageAddress;
        public string CustomHomepageAddress
        {
            get => _customHomepageAddress;
            set
            {
                _customHomepageAddress = value;
                OnPropertyChanged("CustomHomepageAddress");
            }
        }
        private bool _shouldExportContextLinksAsComments;
        public bool ShouldExportContextLinksAsComments
        {
            get => _shouldExportContextLinksAsComments;
            set
            {
                _shouldExportContextLinksAsComments = value;
                OnPropertyChanged("ShouldExportContextLinksAsComments");
            }
        }
        private bool _shouldExportContextLinkWithPageInfo;
        public bool ShouldExportContextLinkWithPageInfo
        {
            get => _shouldExportContextLinkWithPageInfo;
            set
            {
                _shouldExportContextLinkWithPageInfo = value;
                OnPropertyChanged("ShouldExportContextLinkWithPageInfo");
            }
        }
        private bool _shouldExportCommentWithPageInfo;
        public bool ShouldExportCommentWithPageInfo
        {
            get => _shouldExportCommentWithPageInfo;
            set
            {
                _shouldExportCommentWithPageInfo = value;
                OnPropertyChanged("ShouldExportCommentWithPageInfo");
            }
        }

        public ICommand AddFavoriteWebsiteCommand => new RelayCommand(AddFavoriteWebsite);

        /// <summary>
        /// Adds a blank site entry for editing; entries with invalid URLs are pruned when the
        /// settings are written.
        /// </summary>
        private void AddFavoriteWebsite()
        {
            FavoriteSites.Add(new WebsiteSignature());
        }
        private readonly SettingsViewModel _settings;
        /// <summary>
        /// Reads from the settings instance held by AppEnvironment, the same instance
        /// WriteToSettingStorage later writes to.
        /// </summary>
        public SettingsWindowViewModel()
        {
            _settings = AppEnvironment.Instance.SettingsViewModel;

            FormulaAdjustment = _settings.FormulaAdjustment;
            Factor = _settings.FormulaFactor;
            ShouldAdvanceCursor = _settings.ShouldAdvanceCursor;
            ShouldActivateDestinationApplication = _settings.ShouldActivateTargetAppOnExport;
            ShouldAlwaysReplaceCellContent = _settings.ShouldAlwaysReplaceCellContent;
            ShouldUseBelreVoDefaultSdmHomepage = _settings.ShouldUseBelreVoDefaultSdmHomepage;
            FavoriteSites = FavoriteSites.Instance.GetCopy();
            CustomHomepageAddress = _settings.CustomHomepageAddress;
            ShouldExportContextLinksAsComments=_settings.ShouldExportContextLinkAsCommentAndLink;
            ShouldExportContextLinkWithPageInfo = _settings.ShouldExportContextLinkWithPageInfo;
            ShouldExportCommentWithPageInfo=_settings.ShouldExportCommentWithPageInfo;
            // Guarantees at least one row in the list to edit, whether the copy came back null or
            // empty.
            if (FavoriteSites == null || FavoriteSites.Count == 0)
            {
                AddFavoriteWebsite();
            }
        }


        /// <summary>
        /// Writes each local value back through the shared settings' setters. It then removes
        /// entries with invalid URLs from the local copy and reloads the shared favourite-site list
        /// from it.
        /// </summary>
        public void WriteToSettingStorage()
        {
            _settings.FormulaAdjustment = FormulaAdjustment;
            _settings.FormulaFactor = Factor;
            _settings.ShouldAdvanceCursor = ShouldAdvanceCursor;
            _settings.ShouldActivateTargetAppOnExport = ShouldActivateDestinationApplication;
            _settings.ShouldAlwaysReplaceCellContent = ShouldAlwaysReplaceCellContent;
            _settings.ShouldUseBelreVoDefaultSdmHomepage = ShouldUseBelreVoDefaultSdmHomepage;
            _settings.CustomHomepageAddress = CustomHomepageAddress;
            _settings.ShouldExportContextLinkAsCommentAndLink = ShouldExportContextLinksAsComments;
            _settings.ShouldExportContextLinkWithPageInfo = ShouldExportContextLinkWithPageInfo;
            _settings.ShouldExportCommentWithPageInfo = ShouldExportCommentWithPageInfo;

            FavoriteSites.RemoveAnyInvalidUrls(FavoriteSites);
            FavoriteSites.Instance.ReloadFrom(FavoriteSites);
        }


        /// <summary>
        /// An empty or whitespace adjustment is valid. Otherwise it needs an operator sign followed
        /// by a number: "*1000" and "/2.5" pass, while "1000" fails on its first character, "-"
        /// fails the length check and "+abc" fails parsing.
        /// </summary>
        public bool IsValidAdjustment()
        {
            if (string.IsNullOrEmpty(FormulaAdjustment) || string.IsNullOrEmpty(FormulaAdjustment.Trim()))
            {
                return true;
            }

            var adjustment = FormulaAdjustment.Trim();
            if (adjustment.Length < 2)
            {
                return false;
            }

            switch (adjustment[0])
            {
                case '-':
                case '*':
                case '+':
                case '/':
                    break;
                default:
                    return false;
            }

            // Parses with the current culture, and the parsed value itself is discarded.
            return double.TryParse(adjustment.Substring(1), out var result);
        }
    }
}
