using System;
using System.Windows.Input;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using BelreVo.Utilities.Atlas;
using static BelreVo.TaskPane.Lib.TPLogger;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    /// <summary>
    /// Encapsulates identifier related behavior.
    /// </summary>
    public class IdentifierViewModel : ViewModelBase
    {
        #region Fields
        private readonly IReferenceExpression _referenceExpression;
        private readonly ICommand _removeIdentifierCommand;
        private ICommand _launchInfoDialog;
        private ICommand _createReferenceCommand;
        private ICommand _editReferenceCommand;
        private ICommand _deleteReferenceCommand;
        private ModeBase _mode;
        private string _referenceOutput;
        private string _referenceOutputDisplay;
        private string _referenceOutputToolTip;
        private string _referenceKey;
        private string _id;
        private string _name;
        private string _syvarelUrl;
        private string _quickPortfolioSyvarel;
        private bool _hideQuickPortfolio;
        private bool _isValid;
        #endregion

        #region Constructors

        /// <summary>
        /// Creates a new identifier view model for the given mode.
        /// </summary>
        public IdentifierViewModel(ModeBase mode)
        {
            // _mode must be set before SupportsReferencing is read, since that property reads
            // _mode.CanReference; a null mode throws here.
            _mode = mode;
            _removeIdentifierCommand = new RelayCommand(o => Remove());
            if (SupportsReferencing)
            {
                // _referenceExpression stays null when the mode cannot reference, so every use of
                // it below is guarded by SupportsReferencing.
                _referenceExpression = mode.GetReferenceExpression();
            }
            // Starts valid so a new identifier is not flagged before any lookup has run; the ID
            // setter later sets it from the lookup result.
            IsValid = true;
        }

        #endregion

        #region Events

        /// <summary>
        /// Occurs when this viewmodel has been removed.
        /// </summary>
        public event EventHandler Removed = null;

        /// <summary>
        /// Occurs when this viewmodel has data that has changed.
        /// </summary>
        public event EventHandler Changed = null;

        #endregion

        #region Public Methods

        /// <summary>
        /// Invokes Removed event.
        /// </summary>
        public void Remove()
        {
            Removed?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Invokes Changed event.
        /// </summary>
        public void Change()
        {
            // Handlers of Changed may throw; the exception is logged here rather than let out into
            // the property setter or command that called Change.
            try
            {
                Changed?.Invoke(this, EventArgs.Empty);
            }
            catch (System.Exception ex)
            {
                Error(ex);
            }
        }
        #endregion

        #region Properties
        #region Commands
        public ICommand RemoveIdentifierCommand
        {
            get { return _removeIdentifierCommand; }
        }

        /// <summary>
        /// Opens the syvarel dialog for a company.
        /// </summary>
        public ICommand LaunchInfoDialog
        {
            get
            {
                return _launchInfoDialog ?? (_launchInfoDialog = new RelayCommand(o => HandleLaunchInfoDialog()));
            }
        }

        public ICommand CreateReferenceCommand
        {
            get
            {
                return _createReferenceCommand ?? (_createReferenceCommand = new RelayCommand(o => CreateReference(o as ReferenceUpdate)));
            }
        }

        public ICommand EditReferenceCommand
        {
            get
            {
                return _editReferenceCommand ?? (_editReferenceCommand = new RelayCommand(o => EditReference(o as ReferenceUpdate)));
            }
        }

        public ICommand DeleteReferenceCommand
        {
            get
            {
                return _deleteReferenceCommand ?? (_deleteReferenceCommand = new RelayCommand(o => DeleteReference(o as ReferenceUpdate)));
            }
        }
        #endregion
        #region Getters
        private bool SupportsReferencing
        {
            get { return _mode.CanReference; }
        }

        public bool IsApwReferencingEnabled
        {
            get { return _mode.ReferenceType == ModeBase.ReferenceTypes.Apw; }
        }
        #endregion

        #region Settable Properties

        /// <summary>
        /// Sets the identifier using a reference or string expression. In the case of a
        /// reference expression, the saved identifier will be evaulated.
        /// </summary>
        public void SetValue(string value)
        {
            // In a referencing mode the value is first parsed as a possible reference; only when
            // it is not one does it fall through to be treated as plain text.
            if (SupportsReferencing)
            {
                _referenceExpression.SetExpression(value);

                if (_referenceExpression.IsReference)
                {
                    ReferenceOutput = _referenceExpression.ReferenceOutput;
                    ReferenceOutputDisplay = _referenceExpression.Display;
                    ReferenceOutputToolTip = _referenceExpression.ToolTip;
                    ReferenceKey = _referenceExpression.Key;
                    // The raw formula is kept only when the reference is not valid across
                    // documents, so UpdateReference can reapply it later; otherwise it is cleared.
                    StoredReference = !(_referenceExpression.IsReferenceValidCrossDocuments) ? value : "";
                    // ID is set after the reference fields so that the lookup started by the ID
                    // setter sees the reference state already in place.
                    ID = _referenceExpression.ReferenceValue.Trim();
                    OnPropertyChanged("IsReference");
                    Change();
                    // Returning here skips the plain-text branch below, which would otherwise
                    // clear the reference fields just set.
                    return;
                }
                OnPropertyChanged("IsReference");
            }
            // Plain text path: the value is trimmed and every reference field is blanked, so
            // Output falls back to the quoted ID. A null value throws here.
            ID = value.Trim();
            ReferenceOutput = "";
            ReferenceOutputDisplay = "";
            ReferenceOutputToolTip = "";
            // Setting ReferenceKey to empty also resets the reference expression when the mode
            // supports referencing.
            ReferenceKey = "";
            StoredReference = "";
            Change();
        }

        /// <summary>
        /// Attempts to update the reference expression and update the ID value.
        /// If the reference is invalid, the reference flag is turned off, and
        /// the unevaluated string is returned in the Output property this with a "="
        /// or a "+" stripped off
        /// </summary>
        public void UpdateReference()
        {
            // Nothing to refresh when the mode has no reference expression; _referenceExpression
            // is null in that case.
            if (!SupportsReferencing)
            {
                return;
            }
            if (_referenceExpression.IsReference)
            {
                if (!_referenceExpression.IsValid)
                {
                    // Mode changed, reset reference
                    _referenceExpression.SetExpression(ID);
                }
                else
                {
                    // Nothing changed since the last evaluation, so no notifications or Changed
                    // event are raised.
                    if (ID == _referenceExpression.ReferenceValue.Trim() && ReferenceOutput == _referenceExpression.ReferenceOutput)
                    {
                        return;
                    }
                    var idFromReference = _referenceExpression.ReferenceValue.Trim();
                    // An empty evaluation, for example from a blank cell, does not wipe a known
                    // ID; the expression is rebuilt from the ID instead.
                    if (String.IsNullOrEmpty(idFromReference) && !String.IsNullOrEmpty(ID))
                    {
                        _referenceExpression.SetExpression(ID);
                    }
                    else
                    {
                        ID = idFromReference;
                    }
                }

                // Reached after either branch above, so the display fields always match the
                // expression's current state.
                ReferenceOutput = _referenceExpression.ReferenceOutput;
                ReferenceOutputDisplay = _referenceExpression.Display;
                ReferenceOutputToolTip = _referenceExpression.ToolTip;
                ReferenceKey = _referenceExpression.Key;
                OnPropertyChanged("IsReference");
                Change();
            }
            else if (!(_referenceExpression.IsReferenceValidCrossDocuments) && !String.IsNullOrEmpty(StoredReference)
                     && _referenceExpression.IsPotentialExpressionValid(StoredReference))
            {
                SetValue(StoredReference);
            }
        }

        /// <summary>
        /// Gets whether the Output and/or ID value should be wrapped with double quotes.
        /// </summary>
        public bool IsReference
        {
            get { return (SupportsReferencing && _referenceExpression.IsReference); }
        }

        /// <summary>
        /// Gets the formula parameter which can either be the reference output
        /// string or a double quoted string with the ID.
        /// </summary>
        public string Output
        {
            get
            {
                if (SupportsReferencing && _referenceExpression.IsReference)
                {
                    return ReferenceOutput;
                }
                // Plain identifiers are wrapped in double quotes to form a string literal formula
                // argument, e.g. ID FDS gives "FDS".
                return "\"" + ID + "\"";
            }
        }

        /// <summary>
        /// Gets the preview value used in the UI.
        /// </summary>
        public string Preview
        {
            get { return ID; }
        }

        /// <summary>
        /// Gets the evaluated value from the reference expression. This could be a key reference
        /// or automatic offset reference.
        /// </summary>
        public string ReferenceOutput
        {
            get { return _referenceOutput; }
            private set
            {
                _referenceOutput = value;
                OnPropertyChanged("ReferenceOutput");
            }
        }

        /// <summary>
        /// Gets the display value when there's a reference to another worksheet.Provides related data
        /// from the raw reference such as =a1 -> Sheet3!A1
        /// </summary>
        public string ReferenceOutputDisplay
        {
            get { return _referenceOutputDisplay; }
            private set
            {
                _referenceOutputDisplay = value;
                OnPropertyChanged("ReferenceOutputDisplay");

            }
        }

        /// <summary>
        /// Gets the ToolTip value for the refrence output if it's a cross document reference.
        /// </summary>
        public string ReferenceOutputToolTip
        {
            get { return _referenceOutputToolTip; }
            private set
            {
                _referenceOutputToolTip = value;
                OnPropertyChanged("ReferenceOutputToolTip");
            }
        }

        /// <summary>
        /// Gets the identifier's key reference.
        /// </summary>
        public string ReferenceKey
        {
            get { return _referenceKey; }
            private set
            {
                // Null is ignored so the previous key is kept; an empty string is accepted and
                // clears the reference below.
                if (value == null)
                {
                    return;
                }
                _referenceKey = value;
                OnPropertyChanged("ReferenceKey");
                // Only an empty key in a referencing mode resets the expression; any other key
                // returns after notifying.
                if (!(SupportsReferencing && String.IsNullOrEmpty(_referenceKey)))
                {
                    return;
                }
                _referenceExpression.SetExpression("");
                OnPropertyChanged("IsReference");
            }
        }

        /// <summary>
        /// Gets stored reference formula if valid cross document and a valid ID is set.
        /// </summary>
        public string StoredReference { get; private set; }

        /// <summary>
        /// Gets the evalulated identifier.
        /// </summary>
        public string ID
        {
            get { return _id; }
            private set
            {
                // Runs only on a real change, so setting the same ID does not start another
                // company lookup.
                if (_id != value)
                {
                    _id = value;
                    // display something different immediately(and for plain old blank cells, so the viewmodel can be updated with "EQ()"
                    Name = Properties.Resources.LoadingElipses;
                    // Empty IDs skip the lookup; for a reference to a blank cell the name shows
                    // the blank-cell text and the identifier is marked invalid.
                    if (String.Empty == value)
                    {
                        if (SupportsReferencing && _referenceExpression.IsReference)
                        {
                            // removes hover-over ID
                            Name = Properties.Resources.IdentifierViewBlankCell;
                            IsValid = false;
                        }
                        // Returns before the ID and UppercaseID notifications are raised for the
                        // empty value.
                        return;
                    }
                    OnPropertyChanged("ID");
                    OnPropertyChanged("UppercaseID");
                    // attempt to populate the human readable name
                    var bw = new ContextCheckingBackgroundWorker();
                    bw.DoWork += (o, e) =>
                    {
                        // The lookup reads the field _id when the worker runs, so a later ID
                        // change can make this request use the newer value. An exception reaches
                        // the completion handler in e.Error, which logs it and marks the
                        // identifier invalid.
                        e.Result = ServiceManager.GetCompanyInfo(new CompanyInfoServiceArgs(_id));
                    };
                    bw.RunWorkerCompleted += (o, e) =>
                    {
                        if (e.Error != null)
                        {
                            Error("Error getting company info", e.Error);
                            IsValid = false;
                            Name = Properties.Resources.InvalidIdentifier;
                            return;
                        }
                        try
                        {
                            var company = e.Result as FuelService.Models.CompanyInfo;
                            // A null result leaves Name at the loading text and IsValid unchanged.
                            if (!(company is null))
                            {
                                // A company with no name is treated as an unknown identifier.
                                if (company.Name == "" || company.Name == null)
                                {
                                    IsValid = false;
                                    Name = Properties.Resources.InvalidIdentifier;
                                }
                                else
                                {
                                    IsValid = true;
                                    Name = company.Name;
                                    SyvarelUrl = company.InfoSyvarel;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            IsValid = false;
                            Name = Properties.Resources.InvalidIdentifier;
                            Error("Error setting company name", ex);
                        }
                    };
                    bw.RunWorkerAsync();
                }
            }
        }


        /// <summary>
        /// Gets the identifier in upper case which may be stored correctly
        /// in the document.
        /// </summary>
        public string UppercaseID
        {
            // ID is null until first set, so reading this before then throws.
            get { return ID.ToUpper(); }
        }

        /// <summary>
        /// Gets the BelreVo entity's name.
        /// </summary>
        public string Name
        {
            get { return _name; }
            private set
            {
                _name = value;
                OnPropertyChanged("Name");
            }
        }

        /// <summary>
        /// Gets or sets the value of the syvarel link.
        /// </summary>
        public string SyvarelUrl
        {
            get { return _syvarelUrl; }
            set
            {
                _syvarelUrl = value;
                OnPropertyChanged("SyvarelUrl");
                OnPropertyChanged("ShowSyvarel");
            }
        }

        /// <summary>
        /// Gets or sets the value of the quick portfolio syvarel link.
        /// </summary>
        public string QuickPortfolioSyvarel
        {
            get { return _quickPortfolioSyvarel; }
            set
            {
                _quickPortfolioSyvarel = value;
                OnPropertyChanged("QuickPortfolioSyvarel");
                OnPropertyChanged("ShowSyvarel");
            }
        }

        /// <summary>
        /// Gets or sets the flag denoting if quick portfolio should be displayed.
        /// </summary>
        public bool HideQuickPortfolio
        {
            get { return _hideQuickPortfolio; }
            set
            {
                _hideQuickPortfolio = value;
                OnPropertyChanged("HideQuickPortfolio");
                OnPropertyChanged("ShowSyvarel");
            }
        }

        /// <summary>
        /// Gets the flag denoting whether the Syvarel link should be visible.
        /// </summary>
        public bool ShowSyvarel
        {
            get
            {
                // Non-portfolio identifiers need a URL. Portfolios need quick portfolio not
                // hidden, and standalone office users also need a quick portfolio link.
                return (!IsPortfolio && !String.IsNullOrWhiteSpace(SyvarelUrl)) ||
                    (IsPortfolio && !HideQuickPortfolio && (!StandaloneUtilities.IsStandaloneOfficeUser() || !String.IsNullOrEmpty(QuickPortfolioSyvarel)));
            }
        }

        /// <summary>
        /// Set the value for whether this identifier is valid.
        /// </summary>
        public bool IsValid
        {
            get { return _isValid; }
            set
            {
                _isValid = value;
                OnPropertyChanged("IsValid");
            }
        }

        /// <summary>
        /// Gets whether this identifier is a portfolio..
        /// </summary>
        public bool IsPortfolio
        {
            get
            {
                // Prefix and suffix checks ignore case, e.g. index:abc and MY.prt both count as
                // portfolios; invalid identifiers never do.
                return IsValid && !String.IsNullOrEmpty(ID) && (ID.StartsWith("INDEX:", true, null) ||
                                                                ID.EndsWith(".OFDB", true, null) || ID.EndsWith(".PRT", true, null));
            }
        }

        #endregion
        #endregion

        #region Methods

        /// <summary>
        /// Toggle the anchoring state of the reference expression if needed.
        /// </summary>
        internal void ToggleAnchoring()
        {
            // ToggleForm changes the reference text, so UpdateReference runs right after to
            // refresh ID and the outputs.
            if(SupportsReferencing && !(_referenceExpression is null) && _referenceExpression.IsReference)
            {
                _referenceExpression.ToggleForm();
                UpdateReference();
            }
        }

        private void HandleLaunchInfoDialog()
        {
            try
            {
                // Portfolios with a quick portfolio link open that page; everything else opens the
                // company info link.
                if (IsPortfolio && !String.IsNullOrEmpty(QuickPortfolioSyvarel))
                {
                    LaunchHtmlQuickPortfolio();
                }
                else
                {
                    LogSidebarEvent("IdentifierInfoDialogLaunched");
                    ServiceManager.Syvarel(SyvarelUrl);
                }
            }
            catch(Exception ex)
            {
                Error(ex);
            }
        }

        private void LaunchHtmlQuickPortfolio()
        {
            ServiceManager.LaunchQuickPortfolio(QuickPortfolioSyvarel, ID);
            // When this is launched, HTML quick portfolio resave the porfolio. We can't know when that happens exactly, so just wait a bit
            System.Threading.Tasks.Task.Delay(5000).ContinueWith(_ =>
            {
                FdsXlInterface.ClearCacheForIdentifier(ID);
                Change();
            }, System.Threading.Tasks.TaskScheduler.FromCurrentSynchronizationContext());
        }

        private void CreateReference(ReferenceUpdate referenceInfo)
        {
            // The leading "=" makes SetValue parse the name as a reference rather than as a plain
            // identifier.
            SetValue("=" + referenceInfo.Reference.Name);
        }

        private void EditReference(ReferenceUpdate referenceInfo)
        {
            SetValue("=" + referenceInfo.Reference.Name);
        }

        /// <summary>
        /// Deleting a reference replaces it with the referenced value as plain text.
        /// </summary>
        private void DeleteReference(ReferenceUpdate referenceInfo)
        {
            if (!SupportsReferencing)
            {
                return;
            }
            SetValue(referenceInfo.Reference.Value);
        }

        public bool IsSame(string key)
        {
            // Matches either the formula argument (the quoted ID or the reference output) or the
            // reference key.
            return key == Output || key == ReferenceKey;
        }
        #endregion
    }
}
