using System.Windows.Input;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Models;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    /// <summary>
    /// A view model encapsulating the formula options when inserting widgets into Excel.
    /// </summary>
    public class ExcelInsertOptionsViewModel : OptionsViewModel
    {
        public ExcelInsertOptionsViewModel() : base() { }

        public ExcelInsertOptionsViewModel(Parameters parameters, FormulaOptionsBase options)
            : base(parameters, options) { }

        /// <summary>
        /// Initializes the insert data model with a Excel data download mode.
        /// </summary>
        protected override void PopulateMode()
        {
            switch (_formulaOptionsModel.FormulaMode)
            {
                case ModeType.Fql:
                    // Real time and hidden prefix and suffix come from the parameters passed at
                    // construction, so clones keep the same choices.
                    _mode = new DataDownloadingMode(_parameters.IsRealTimeEnabledForFqlMode)
                    { IsPrefixAndSuffixHidden = _parameters.IsPrefixAndSuffixHiddenInSimpleModes };
                    break;
                case ModeType.Excel:
                    _mode = new EqFdsMode(_parameters.IsCellReferencingEnabled);
                    break;
                case ModeType.ScreeningExcel:
                    _mode = new ScreeningMode() 
                    { IsPrefixAndSuffixHidden = _parameters.IsPrefixAndSuffixHiddenInSimpleModes };
                    break;
                default:
                    // Any other mode type falls back to a data downloading mode with its default
                    // arguments, ignoring the parameters.
                    _mode = new DataDownloadingMode();
                    break;
            }
        }
    }
    /// <summary>
    /// An options model for editing Excel modes that does not have dates/headers, reference, or real time.
    /// </summary>
    public class ExcelEditOptionsViewModel : ExcelInsertOptionsViewModel
    {
        public ExcelEditOptionsViewModel()
            : this(new Parameters())
        {
        }

        /// <summary>
        /// Editing uses a plain FormulaOptionsModel in place of the settings-based default options.
        /// </summary>
        public ExcelEditOptionsViewModel(Parameters parameters)
            : base(parameters, new FormulaOptionsModel())
        {

        }

        /// <summary>
        /// Excel formulas currently don't support getting dates and headers.
        /// </summary>
        public override bool SupportsDatesAndHeaders
        {
            // Hides dates and headers even in modes that support them.
            get { return false; }
        }

        /// <summary>
        /// Disables clicking the settings button.
        /// </summary>
        public override ICommand ShowSettingsCommand
        {
            // A null command leaves the settings button with nothing to run.
            get { return null; }
        }

    }
}
