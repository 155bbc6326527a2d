using System;
using System.Collections.ObjectModel;
using System.Windows.Input;
using BelreVo.Utilities.Atlas;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Models;
using static BelreVo.TaskPane.Lib.TPLogger;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    /// <summary>
    /// View model class for indicating which class of formula options will be contained.
    /// </summary>
    public abstract class OptionsViewModel : ViewModelBase
    {
        #region Private Members

        /// <summary>
        /// Encapsulates the data model for insert options.
        /// </summary>
        protected FormulaOptionsBase _formulaOptionsModel;

        /// <summary>
        /// Holds the Mode view model object.
        /// </summary>
        protected ModeBase _mode;

        /// <summary>
        /// The parameters used in constructing the options. This is so it can be passed along
        /// in cloning for tasks like copy/pasting am ode.
        /// </summary>
        protected Parameters _parameters;

        /// <summary>
        /// Backing field for the show settings command property.
        /// </summary>
        ICommand _showSettingsCommand;


        /// <summary>
        /// Backing field for the apply format command property.
        /// </summary>
        ICommand _applyFormulaFormatCommand;

        #endregion

        #region Constructors

        /// <summary>
        /// The default builds options from settings with default parameters.
        /// </summary>
        public OptionsViewModel()
            : this(new Parameters(), new SettingsBasedFormulaOptions())
        {
        }

        /// <summary>
        /// Creates a new instance with constructor injection of the formula options model.
        /// </summary>
        public OptionsViewModel(Parameters parameters, FormulaOptionsBase options)
        {
            _parameters = parameters;
            // _parameters is assigned first because Initialize calls PopulateMode, which
            // subclasses read _parameters in.
            Initialize(options);
        }

        #endregion

        #region Properties

        #region Commands
        /// <summary>
        /// Opens the sidebar settings.
        /// </summary>
        public virtual ICommand ShowSettingsCommand
        {
            get
            {
                return _showSettingsCommand ?? (_showSettingsCommand = new RelayCommand(o =>
                {
                    try
                    {
                        Globals.PaneManager.ShowSidebarSettings();
                    }
                    catch (Exception ex)
                    {
                        Error(ex);
                    }
                }));
            }
        }


        /// <summary>
        /// Applies changes the format string.
        /// </summary>
        public virtual ICommand ApplyFormulaFormatCommand
        {
            get
            {
                return _applyFormulaFormatCommand ?? (_applyFormulaFormatCommand = new RelayCommand(o =>
                {
                    try
                    {
                        // A non-string command parameter sets the format to null.
                        FormatString = o as string;
                    }
                    catch (Exception ex)
                    {
                        Error(ex);
                    }
                }));
            }
        }

        #endregion Commands


        /// <summary>
        /// Gets the mode descriptor for this options model.
        /// </summary>
        public ModeBase Mode
        {
            get { return _mode; }
        }

        public ModeType FormulaMode
        {
            get { return _formulaOptionsModel.FormulaMode; }
            set { _formulaOptionsModel.FormulaMode = value; }
        }

        public string ModeShortName
        {
            get { return Mode.ShortName; }
        }

        public string ModeChangeToolTip
        {
            get
            {
                return Mode.LongName + Properties.Resources.ModeStatusTT;
            }
        }

        public string ModeLongName
        {
            get
            {
                return Mode.LongName;
            }
        }

        public string ModeLongNameToolTip
        {
            get
            {
                return Mode.LongName + Properties.Resources.Mode;
            }
        }

        #region Settable Properties

        /// <summary>
        /// Gets or sets the value for vertical layout (opposite of "HorizontalLayout")
        /// </summary>
        public bool VerticalLayout
        {
            // VerticalLayout and HorizontalLayout are two views of Orientation; setting either to
            // false selects the other orientation.
            get { return Orientation == OutputFormula.OrientationType.Vertical; }
            set { Orientation = value ? OutputFormula.OrientationType.Vertical : OutputFormula.OrientationType.Horizontal; }
        }

        /// <summary>
        /// Gets or sets whether the output is horitonzal.
        /// </summary>
        public bool HorizontalLayout
        {
            get { return Orientation == OutputFormula.OrientationType.Horizontal; }
            set { Orientation = value ? OutputFormula.OrientationType.Horizontal : OutputFormula.OrientationType.Vertical; }
        }

        /// <summary>
        /// Gets or sets the orientation for widgets in this collection.
        /// </summary>
        public OutputFormula.OrientationType Orientation
        {
            get { return _formulaOptionsModel.Orientation; }
            set
            {
                // Only real changes notify both layout flags and raise OptionChanged, so repeated
                // binding writes stay quiet.
                if (value != _formulaOptionsModel.Orientation)
                {
                    _formulaOptionsModel.Orientation = value;
                    OnPropertyChanged("HorizontalLayout");
                    OnPropertyChanged("VerticalLayout");
                    OnOptionChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets how NA values are output.
        /// </summary>
        public OutputFormula.NaValueType NaType
        {
            get { return _formulaOptionsModel.NaType; }
            // NaType, CustomNaString and TextAfterFormula write straight to the model without
            // raising change notifications or OptionChanged.
            set { _formulaOptionsModel.NaType = value; }
        }

        /// <summary>
        /// Gets the collection of formats that will show in the GUI.
        /// </summary>
        /// <value>The format string list.</value>
        public ObservableCollection<FormulaFormatViewModelBase> FormatStringList { get; set; }


        /// <summary>
        /// Gets or sets the custom text used for NA value.
        /// Makes this string visible in this UI instead of only in configuration screen.
        /// </summary>
        public string CustomNaString
        {
            get { return _formulaOptionsModel.CustomNaString; }
            set { _formulaOptionsModel.CustomNaString = value; }
        }


        /// <summary>
        /// Gets or sets the format string property, which is synced across
        /// all data model properties.
        /// </summary>
        public string FormatString
        {
            get { return _formulaOptionsModel.FormatString; }
            set
            {
                // Unlike the flag setters, this always notifies and raises OptionChanged, even
                // when the value is the same.
                _formulaOptionsModel.FormatString = value;
                OnPropertyChanged("FormatString");
                OnOptionChanged();
            }
        }

        /// <summary>
        /// Gets or sets a formula argument specifying text to append.
        /// </summary>
        public string TextAfterFormula
        {
            get { return _formulaOptionsModel.TextAfterFormula; }
            set { _formulaOptionsModel.TextAfterFormula = value; }
        }

        /// <summary>
        /// Gets or sets whether the formula should return the relevant date.
        /// </summary>
        public bool OutputDates
        {
            get { return _formulaOptionsModel.ShouldOutputDates; }
            set
            {
                if (value != _formulaOptionsModel.ShouldOutputDates)
                {
                    _formulaOptionsModel.ShouldOutputDates = value;
                    OnPropertyChanged("OutputDates");
                    OnOptionChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets whether formulas should be outputting companynames.
        /// </summary>
        public bool OutputCompanyNames
        {
            get { return _formulaOptionsModel.ShouldOutputCompanyNames; }
            set
            {
                if (value != _formulaOptionsModel.ShouldOutputCompanyNames)
                {
                    _formulaOptionsModel.ShouldOutputCompanyNames = value;
                    OnPropertyChanged("OutputCompanyNames");
                    OnOptionChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets whether formulas should be outputting company descriptions.
        /// </summary>
        public bool OutputItemDescriptions
        {
            get { return _formulaOptionsModel.ShouldOutputItemDescriptions; }
            set
            {
                if (value != _formulaOptionsModel.ShouldOutputItemDescriptions)
                {
                    _formulaOptionsModel.ShouldOutputItemDescriptions = value;
                    OnPropertyChanged("OutputItemDescriptions");
                    OnOptionChanged();
                }
            }
        }

        /// <summary>
        /// Gets whether the mode associated with this options model supports dates & headers.
        /// </summary>
        public virtual bool SupportsDatesAndHeaders
        {
            get { return Mode.SupportsDatesAndHeaders; }
        }

        #endregion

        #endregion Properties

        protected void Initialize(FormulaOptionsBase optionsModel)
        {
            // Separators are fixed, so the format strings below always use "." for decimals and
            // "," for thousands, e.g. "#,##0.00".
            const string decimalSeparator = ".";
            const string thousandSeparator = ",";
            FormatStringList = new ObservableCollection<FormulaFormatViewModelBase>()
            {
                new FormulaFormatViewModel("General"),

                new FormulaFormatCategoryViewModel("Dates", new String[] {
                    "m/d/yyyy",
                    "mm/dd/yyyy",
                    "mmmm d, yyyy",
                    "mmm-yy",
                    "m-yy",
                    "mmm-d-yy",
                    "d-mmm-yy",
                    "d-mmm",
                    "dd-mmm-yy"
                }),

                new FormulaFormatCategoryViewModel("Currency", new String[] {
                    "$#" + thousandSeparator + "##0",
                    "$#" + thousandSeparator + "##0" + decimalSeparator + "0",
                    "$#" + thousandSeparator + "##0" + decimalSeparator + "00",
                    "£#" + thousandSeparator + "##0",
                    "£#" + thousandSeparator + "##0" + decimalSeparator + "0",
                    "£#" + thousandSeparator + "##0" + decimalSeparator + "00",
                    "#" + thousandSeparator + "##0 €",
                    "#" + thousandSeparator + "##0" + decimalSeparator + "0 €",
                    "#" + thousandSeparator + "##0" + decimalSeparator + "00 €",
                    "¥#" + thousandSeparator + "##0",
                    "¥#" + thousandSeparator + "##0" + decimalSeparator + "0",
                    "¥#" + thousandSeparator + "##0" + decimalSeparator + "00"
                }),

                new FormulaFormatCategoryViewModel("Percent", new String[] {
                    "0%",
                    "0" + decimalSeparator + "0%",
                    "0" + decimalSeparator + "00%"
                }),

                new FormulaFormatCategoryViewModel("Multiple", new String[] {
                    "0x",
                    "0" + decimalSeparator + "0x",
                    "0" + decimalSeparator + "00x"
                }),
                new FormulaFormatCategoryViewModel("Decimal", new String[] {
                    "#" + thousandSeparator + "##0",
                    "#" + thousandSeparator + "##0" + decimalSeparator + "0",
                    "#" + thousandSeparator + "##0" + decimalSeparator + "00",
                    "#" + thousandSeparator + "##0;(#" + thousandSeparator + "##0)",
                    "#" + thousandSeparator + "##0" + decimalSeparator + "0;(#" + thousandSeparator + "##0" + decimalSeparator + "0)",
                    "#" + thousandSeparator + "##0" + decimalSeparator + "00;(#" + thousandSeparator + "##0" + decimalSeparator + "00)"
                })
            };

            // The model is assigned after the format list so the list exists before any mode event
            // fires.
            _formulaOptionsModel = optionsModel;
            _formulaOptionsModel.ModeSettingChanged += OnModeSettingChanged;
            _formulaOptionsModel.ListSettingChanged += OnListViewChanged;
            // Called once here because PopulateMode needs the model just set; later mode changes
            // come through OnModeSettingChanged.
            UpdateMode();
        }

        /// <summary>
        /// Wraps the event so an exception in ListViewChanged handlers is logged rather than passed
        /// back to the options model.
        /// </summary>
        private void OnListViewChanged(object sender, EventArgs e)
        {
            try
            {
                OnListViewChanged();
            }
            catch (Exception ex)
            {
                Error(ex);
            }
        }

        /// <summary>
        /// Handler for the FormulaMode setting changed event.
        /// </summary>
        private void OnModeSettingChanged(object sender, EventArgs e)
        {
            try
            {
                UpdateMode();
            }
            catch (Exception ex)
            {
                Error(ex);
            }
        }

        #region Events

        /// <summary>
        /// Occurs when an option changes, so that the GUI can react.
        /// </summary>
        public event EventHandler OptionChanged;
        public event EventHandler ModeChanged;
        public event EventHandler ListViewChanged;

        #endregion

        #region Protected

        /// <summary>
        /// Fires the OptionChanged event.
        /// </summary>
        protected virtual void OnOptionChanged()
        {
            if (OptionChanged != null)
            {
                OptionChanged(this, EventArgs.Empty);
            }
        }

        protected virtual void OnListViewChanged()
        {
            if (ListViewChanged != null)
            {
                ListViewChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Fires the ModeChanged event.
        /// </summary>
        protected virtual void OnModeChanged()
        {
            if (ModeChanged != null)
            {
                ModeChanged(this, EventArgs.Empty);
            }
        }

        #endregion

        #region Private

        private void UpdateMode()
        {
            // _mode is replaced before the notifications so bound mode names read the new mode.
            PopulateMode();
            OnPropertyChanged("Mode");
            OnPropertyChanged("SupportsDatesAndHeaders");
            OnPropertyChanged("ModeShortName");
            OnPropertyChanged("ModeLongName");
            OnPropertyChanged("ModeLongNameToolTip");
            OnPropertyChanged("ModeChangeToolTip");
            OnModeChanged();
        }

        /// <summary>
        /// Called from the base constructor, so implementations run before the subclass constructor
        /// body and may only rely on fields set by the base.
        /// </summary>
        protected abstract void PopulateMode();

        #endregion

        #region IDisposable Support

        protected override void OnDispose()
        {
            // Handlers are detached before the model is disposed so the model holds no references
            // back to this view model.
            if (_formulaOptionsModel != null)
            {
                _formulaOptionsModel.ModeSettingChanged -= OnModeSettingChanged;
                _formulaOptionsModel.ListSettingChanged -= OnListViewChanged;
                _formulaOptionsModel.Dispose();
            }
            base.OnDispose();
        }
        #endregion

        /// <summary>
        /// A POCO type used as a parameter in constructors facilitating the freezing of options.
        /// </summary>
        public class Parameters
        {
            /// <summary>
            /// Defaults: cell referencing on, real time for the Fql mode off, prefix and suffix
            /// shown.
            /// </summary>
            public Parameters()
            {
                IsCellReferencingEnabled = true;
                IsRealTimeEnabledForFqlMode = false;
                IsPrefixAndSuffixHiddenInSimpleModes = false;
            }

            public bool IsCellReferencingEnabled { get; set; }
            public bool IsRealTimeEnabledForFqlMode { get; set; }
            public bool IsPrefixAndSuffixHiddenInSimpleModes { get; set; }
        }
    }
}
