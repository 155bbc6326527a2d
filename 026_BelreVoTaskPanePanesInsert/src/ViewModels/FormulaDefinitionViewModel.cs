/*
 * Wraps one Formula for display and interaction in the insert task pane, passing most properties
 * straight through to that shared object. Load fetches the full definition from FormulaFactory,
 * copies its fields onto the existing Formula, marks it loaded and then primes the validity cache
 * from the argument values. The favorite setters build a change request from the state before the
 * change, update the formula, queue the request, notify the icon properties and log an event.
 * Several text, child view model and command properties are built on first read and then cached,
 * so they keep the formula values from that moment. Selection changes raise FormulaSelected or
 * FormulaDeselected, and the custom-definition command loads on a background worker before raising
 * UseCustomFormulaDefinition.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Properties;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class FormulaDefinitionViewModel : ViewModelBase
    {
        #region Standard Service Items
        /// <summary>
        /// Formula definition tied to this instance
        /// </summary>
        private readonly Formula _formula;
        #endregion

        #region Constructor
        /// <summary>
        /// Constructor assigns formula object and prepopulates the formula validity cache.
        /// </summary>
        public FormulaDefinitionViewModel(Formula formula)
        {
            // A null argument is replaced with an empty Formula, so every member can dereference
            // _formula without a null check.
            _formula = formula ?? new Formula();
            // Does nothing unless the formula is already Loaded and has Arguments, because of the
            // guard in PopulateFormulaValidityCacheWithArguments; otherwise the cache is filled
            // later by Load.
            PopulateFormulaValidityCacheWithArguments();
        }
        #endregion

        #region Standard Service Area

        /// <summary>
        /// The flag lives on the Formula object itself, so any other holder of the same Formula
        /// sees it change.
        /// </summary>
        public bool Loaded
        {
            get { return _formula.Loaded; }
            set { _formula.Loaded = value; }
        }

        public void Load()
        {
            // Once loaded, Load returns at once without calling FormulaFactory, so repeated calls,
            // including the one from the custom-definition worker, are cheap.
            if (Loaded) return;
            try
            {
                Formula freshFormula = FormulaFactory.GetFormula(_formula.Name, _formula.IsScreening, true);
                // On a name mismatch nothing is copied and Loaded stays false, so a later call
                // tries the fetch again.
                if (freshFormula.Name != _formula.Name)
                {
                    TPLogger.Error("Error loading formula");
                    return;
                }
                // Fields are copied onto the existing object rather than replacing it, so
                // FormulaDescriptionViewModel and anyone else holding _formula see the new values.
                // Name, Description, Sources, Categories and the favorite flags are not copied and
                // keep their current values, including favorites set through UpdateFavorites.
                _formula.FullDescription = freshFormula.FullDescription;
                _formula.DefinitionHtml = freshFormula.DefinitionHtml;
                _formula.DefinitionUrl = freshFormula.DefinitionUrl;
                _formula.DescriptionSegments = freshFormula.DescriptionSegments;
                _formula.MasterSlaveInfoList = freshFormula.MasterSlaveInfoList;
                _formula.Arguments = freshFormula.Arguments;
                _formula.DisplayOrder = freshFormula.DisplayOrder;
                _formula.OutputOrder = freshFormula.OutputOrder;
                _formula.PostProcessingInfoList = freshFormula.PostProcessingInfoList;
                _formula.ForceRefreshArguments = freshFormula.ForceRefreshArguments;
                _formula.AlternateNames = freshFormula.AlternateNames;
                _formula.ScreeningEquivalenceArguments = freshFormula.ScreeningEquivalenceArguments;
                _formula.ArgumentDelimiter = freshFormula.ArgumentDelimiter;
                _formula.Equivalence = freshFormula.Equivalence;
                _formula.IsEditable = freshFormula.IsEditable;
                _formula.CustomDate = freshFormula.CustomDate;
                _formula.CustomAnalyst = freshFormula.CustomAnalyst;
                _formula.CustomCategory = freshFormula.CustomCategory;
                _formula.CustomHeading = freshFormula.CustomHeading;
                _formula.CustomLongDescription = freshFormula.CustomLongDescription;
                _formula.RelativeType = freshFormula.RelativeType;
                _formula.ExcelFormat = freshFormula.ExcelFormat;
                // Loaded must be set before the cache call, because that method returns early
                // while Loaded is false.
                Loaded = true;
                PopulateFormulaValidityCacheWithArguments();
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed; if the failure happens before the flag is set,
                // the formula stays unloaded and callers keep the old values.
                TPLogger.Error(ex);
            }
        }

        public string Name => _formula.Name;

        public string Description => _formula.Description;

        public string DataType => _formula.DataType;

        public List<string> SourceTypes => _formula.SourceTypes;

        public List<string> Sources => _formula.Sources;

        public string FirstSource
        {
            get
            {
                // With a null or empty Sources list this returns the placeholder text and logs an
                // error on every read.
                if (Sources != null && Sources.Count > 0) return Sources[0];
                TPLogger.Error("Formula " + Name + " retrieved with no sources");
                return "No Sources";
            }
        }

        public bool BelrevoRecommended => _formula.BelrevoRecommended;

        #region Favorites
        public ChangeFavoriteRequestArgs MakeChangeFavoriteArgs(bool changedPersonalFavorite, bool changedClientFavorite)
        {
            // Combines the stored favorite flags with the requested ones. Because the setters call
            // this before assigning, the stored flags are still the old values.
            return new ChangeFavoriteRequestArgs(_formula.Name, _formula.IsScreening, FirstSource, _formula.PersonalFavorite,
                _formula.ClientFavorite, changedPersonalFavorite, changedClientFavorite);
        }

        /// <summary>
        /// Used when we receive updated favorites info in the middle of processing.  This can happen when a
        /// user favorites a formula before we've loaded the formula definitions.
        /// </summary>
        public void UpdateFavorites(Formula formula)
        {
            // Only the two favorite flags are taken from the incoming formula; the rest of the
            // definition is left unchanged.
            _formula.PersonalFavorite = formula.PersonalFavorite;
            _formula.ClientFavorite = formula.ClientFavorite;
        }

        private void LogFavoriteChange(bool favorite, bool favoriteType)
        {
            Dictionary<string, string> properties = new Dictionary<string, string>();
            properties["FormulaName"] = _formula.Name;
            properties["Mode"] = _formula.IsScreening? "Screening": "FDS";
            properties["Source"] = _formula.Sources[0];
            // The favorite argument is the new value, so true is logged as added; favoriteType
            // true means the personal flag changed.
            properties["Favorite"] = favorite ? "added" : "removed";
            properties["FavoriteType"] = favoriteType ? "Personal" : "Client";

            TPLogger.LogSidebarEvent("Change Favorite", properties);
        }

        public bool PersonalFavorite
        {
            get { return _formula.PersonalFavorite; }
            set
            {
                // The request must be built before the assignment so that it records both states.
                // For example, with personal false and client true, setting personal to true sends
                // stored false/true and changed true/true.
                ChangeFavoriteRequestArgs request = MakeChangeFavoriteArgs(changedPersonalFavorite: value, changedClientFavorite: _formula.ClientFavorite);
                _formula.PersonalFavorite = value;

                ChangeFavoriteBuffer.ChangeFavoriteRequest(request);

                // The three icon properties are derived from both flags, so all of them are
                // re-notified whenever either flag changes.
                OnPropertyChanged("ShowPersonalImage");
                OnPropertyChanged("ShowClientImage");
                OnPropertyChanged("ShowBothFavoriteImage");

                LogFavoriteChange(value, true);
            }
        }

        public bool ClientFavorite
        {
            get { return _formula.ClientFavorite; }
            set
            {
                // Mirrors the PersonalFavorite setter: the request is captured before the
                // assignment, and the client flag is the one taken from the new value.
                ChangeFavoriteRequestArgs request = MakeChangeFavoriteArgs(changedPersonalFavorite: _formula.PersonalFavorite, changedClientFavorite: value);
                _formula.ClientFavorite = value;

                ChangeFavoriteBuffer.ChangeFavoriteRequest(request);

                OnPropertyChanged("ShowPersonalImage");
                OnPropertyChanged("ShowClientImage");
                OnPropertyChanged("ShowBothFavoriteImage");

                LogFavoriteChange(value, false);
            }
        }

        /// <summary>
        /// At most one of the three icon flags is true at a time, and none is true when the formula
        /// is in neither favorite list.
        /// </summary>
        public bool ShowPersonalImage => PersonalFavorite && !ClientFavorite;

        public bool ShowClientImage => ClientFavorite && !PersonalFavorite;

        public bool ShowBothFavoriteImage => PersonalFavorite && ClientFavorite;

        #endregion

        public List<FormulaCategory> Categories => _formula.Categories;

        public bool SkipOnMultiSelection => _formula.SkipOnMultiSelection;

        /// <summary>
        /// Real-time formulas are recognised only by the "RTP_" prefix on the name.
        /// </summary>
        public bool IsRealTime => Name.StartsWith("RTP_");

        public bool IsNoSymbol => _formula.NoSymbol;

        public bool IsScreening => _formula.IsScreening;

        public string Frequency => _formula.Frequency;

	public bool HasFrequency => !string.IsNullOrEmpty(Frequency);

        public List<Formula.Shortcut> Shorcuts => _formula.Shortcuts;

        public string Equivalence => _formula.Equivalence;

        #region Custom
	public bool IsEditable => _formula.IsEditable;

	public bool IsCustom => _formula.IsCustom;

	public string CustomDate => _formula.CustomDate;

	public string CustomAnalyst => _formula.CustomAnalyst;

	/// <summary>
	/// The analyst is shown only when no source is exactly "Personal" and the analyst text contains
	/// something other than whitespace.
	/// </summary>
	public bool ShouldShowAnalyst => !Sources.Contains("Personal") && !string.IsNullOrWhiteSpace(CustomAnalyst);

	public string CustomHeading => _formula.CustomHeading;

	public string CustomLongDescription => _formula.CustomLongDescription;

	public string CustomCategory => _formula.CustomCategory;

	public string RelativeType => _formula.RelativeType;

	public string ExcelFormat => _formula.ExcelFormat;

	private string _concatenatedSourceAnalysisFreqName;

        public string ConcatenatedSourceAnalysisFreqName
        {
            get
            {
                // Builds "source - [analyst - ][frequency - ]name"; for example, source "S", no
                // analyst, frequency "Q" and name "N" give "S - Q - N". The result always holds at
                // least " - ", so after the first read it is never rebuilt, even if Load later
                // changes the analyst or frequency.
                if (string.IsNullOrEmpty(_concatenatedSourceAnalysisFreqName))
                {
                    System.Text.StringBuilder sb = new System.Text.StringBuilder();
                    sb.AppendFormat("{0} - ", FirstSource);

                    if (ShouldShowAnalyst)
                    {
                        sb.AppendFormat("{0} - ", CustomAnalyst);
                    }

                    if (HasFrequency)
                    {
                        sb.AppendFormat("{0} - ", Frequency);
                    }

                    sb.Append(Name);

                    _concatenatedSourceAnalysisFreqName = sb.ToString();
                }

                return _concatenatedSourceAnalysisFreqName;
            }
        }

	#endregion Custom

        private string _syntaxViewTooltip;

        /// <summary>
        /// Built on first read as the first source and the description on two lines, then reused.
        /// </summary>
        public string SyntaxViewTooltip =>
            _syntaxViewTooltip ?? (_syntaxViewTooltip = FirstSource + Environment.NewLine + Description);

        public List<string> DisplayOrder => _formula.DisplayOrder;

        public List<string> OutputOrder => _formula.OutputOrder;

        public Dictionary<string, Argument> Arguments => _formula.Arguments;

        public List<MasterSlaveInfo> MasterSlaveInfoList => _formula.MasterSlaveInfoList;

        public List<PostProcessingInfo> PostProcessingInfoList => _formula.PostProcessingInfoList;

        public List<string> ForceRefreshArguments => _formula.ForceRefreshArguments;

        public List<string> ScreeningEquivalenceArguments => _formula.ScreeningEquivalenceArguments;

        public string ArgumentDelimiter => _formula.ArgumentDelimiter;

        #endregion

        #region Definition

        public string FullDescription => _formula.FullDescription;

        private FormulaDescriptionViewModel _formulaDescription;

        /// <summary>
        /// Created on first read from the shared formula. Its constructor copies FullDescription,
        /// so reading this before Load keeps the pre-load description text.
        /// </summary>
        public FormulaDescriptionViewModel FormulaDescription => _formulaDescription ??
                                                                (_formulaDescription =
                                                                    new FormulaDescriptionViewModel(_formula));

        /// <summary>
        /// The plain-text definition is shown only when there is no HTML definition.
        /// </summary>
        public bool IsTextDefinitionShown => string.IsNullOrEmpty(DefinitionHtml);

        public string DefinitionHtml => _formula.DefinitionHtml;

        public string DefinitionUrl => _formula.DefinitionUrl;

        public bool ShowFormulaInfoLink => !String.IsNullOrEmpty(_formula.FormulaInfoSyvarelUrl);

        private ICommand _launchFormulaInfoCommand;
        /// <summary>
        /// Each command is created once on first access and reused for later bindings.
        /// </summary>
        public ICommand LaunchFormulaInfoCommand => _launchFormulaInfoCommand ??
                                                    (_launchFormulaInfoCommand = new RelayCommand(o => LaunchFormulaInfoDialog()));

        private void LaunchFormulaInfoDialog()
        {
            try
            {
                // The URL is checked again because the command can run whether or not
                // ShowFormulaInfoLink is true.
                if (!String.IsNullOrEmpty(_formula.FormulaInfoSyvarelUrl))
                    ServiceManager.Syvarel(_formula.FormulaInfoSyvarelUrl);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private ICommand _copyDefinitionCommand;
        public ICommand CopyDefinitionCommand => _copyDefinitionCommand ??
                                                    (_copyDefinitionCommand = new RelayCommand(o => CopyDefinition()));

        private void CopyDefinition()
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            // The copied text is the name on its own line followed by the description text, which
            // is the source line and then the flat description. Nothing is placed on the clipboard
            // when both are empty.
            if (!String.IsNullOrEmpty(Name))
            {
                sb.AppendLine(Name);
            }

            if (!string.IsNullOrEmpty(FormulaDescription.ToString()))
            {
                sb.Append(FormulaDescription.ToString());
            }

            if (sb.Length > 0)
            {
                Clipboard.SetText(sb.ToString());
            }
        }
        #endregion

        #region IsSelected

        public event EventHandler FormulaSelected;

        public event EventHandler FormulaDeselected;

        private bool _isSelected;

        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                // Assigning the current value returns early, so the property notification and the
                // events fire only on a real change.
                if (_isSelected == value) return;
                _isSelected = value;
                OnPropertyChanged("IsSelected");
                // The matching event is raised after the property notification, and only when a
                // handler is attached.
                if (IsSelected && FormulaSelected != null) FormulaSelected(this, EventArgs.Empty);
                else if (!IsSelected && FormulaDeselected != null) FormulaDeselected(this, EventArgs.Empty);
            }
        }
        #endregion

        #region Custom Formula Definition

        public event EventHandler<UseCustomFormulaDefinitionEventArgs> UseCustomFormulaDefinition;

        /// <summary>
        /// Set by the owner of this view model; together with IsCustom it controls whether the
        /// custom-formula context menu appears.
        /// </summary>
        public bool IsUseCustomFormulaDefinitionEnabled { get; set; }

        public bool ShouldShowCustomFormulaContextMenu => IsUseCustomFormulaDefinitionEnabled && IsCustom;

        public string UseCustomFormulaText => "Use custom formula (" + Name + ")";

        public string UseCustomFormulaDefinitionText => "Use " + Name + "'s definition";

        private ICommand _useCustomFormulaDefinitionCommand;
        public ICommand UseCustomFormulaDefinitionCommand => _useCustomFormulaDefinitionCommand ??
                                                             (_useCustomFormulaDefinitionCommand =
                                                                 new RelayCommand(o => TriggerUseCustomFormulaDefinition()));

        private void TriggerUseCustomFormulaDefinition()
        {
            try
            {
                // use the BackgroundWorker to make sure we can Load formula if it hasn't already been
                // when we firing UseCustomFormulaDefinition event
                var worker = new ContextCheckingBackgroundWorker();
                // Load runs on the worker thread, so the completion handler sees the loaded
                // Equivalence. If Load fails, it logs the error and the event is still raised with
                // the values already present.
                worker.DoWork += (o, e) => Load();
                worker.RunWorkerCompleted += (o, e) =>
                {
                    try
                    {
                        // Exceptions thrown by event handlers are logged here instead of escaping
                        // from the completion callback.
                        if (UseCustomFormulaDefinition != null)
                        {
                            UseCustomFormulaDefinition(this, new UseCustomFormulaDefinitionEventArgs
                            {
                                Name = Name,
                                Description = Description,
                                Definition = Equivalence
                            });
                        }
                    }
                    catch (Exception ex)
                    {
                        TPLogger.Error(ex);
                    }
                };

                worker.RunWorkerAsync();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
        #endregion

        private void PopulateFormulaValidityCacheWithArguments()
        {
            // Requires a loaded definition, so the constructor call does nothing for an unloaded
            // formula and Load repeats it once the arguments arrive.
            if (!Loaded || Arguments == null) return;

            foreach (Argument argument in Arguments.Values)
            {
                foreach (EnumValue value in argument.Values)
                {
                    // Every enum value of every argument is registered. Trim('-') removes dashes
                    // from both ends, so "-ABC-" becomes "ABC", and it is passed with its
                    // IsFqlCode flag and the formula's screening mode.
                    FormulaFactory.PrepopulateValidity(value.Output.Trim('-'), value.IsFqlCode, IsScreening);
                }
            }
        }
    }
}
