using System.Windows.Input;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Models;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    /// <summary>
    /// An options view model encapsulating the Word active field modes to insert widgets.
    /// </summary>
    public class WordInsertOptionsViewModel : OptionsViewModel
    {
        public WordInsertOptionsViewModel() : base() { }

        public WordInsertOptionsViewModel(Parameters parameters, FormulaOptionsBase options)
            : base(parameters, options) { }

        /// <summary>
        /// Initializes the Word mode data model.
        /// </summary>
        protected override void PopulateMode()
        {
            // A new mode object is built on every mode update, whatever FormulaMode is.
            _mode = new WordActiveFieldMode();
        }
    }

    /// <summary>
    /// An options model for editing Word active field modes that does not have dates/headers, reference, or real time.
    /// </summary>
    public class WordEditOptionsViewModel : WordInsertOptionsViewModel
    {
        public WordEditOptionsViewModel()
            : this(new Parameters())
        {
        }

        /// <summary>
        /// Editing uses a plain FormulaOptionsModel in place of the settings-based default options.
        /// </summary>
        public WordEditOptionsViewModel(Parameters parameters)
            : base(parameters, new FormulaOptionsModel())
        {

        }

        /// <summary>
        /// Word formulas currently don't support getting dates and headers.
        /// </summary>
        public override bool SupportsDatesAndHeaders
        {
            // Hides dates and headers whatever the mode itself reports.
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
