using System.Windows.Input;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Models;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    /// <summary>
    /// An options view model encapsulating the PowerPoint active field modes to insert widgets.
    /// </summary>
    public class PowerPointInsertOptionsViewModel : OptionsViewModel
    {
        public PowerPointInsertOptionsViewModel() : base() { }

        public PowerPointInsertOptionsViewModel(Parameters parameters, FormulaOptionsBase options)
            : base(parameters, options) { }

        /// <summary>
        /// Initializes the Powerpoint mode data model.
        /// </summary>
        protected override void PopulateMode()
        {
            // A new mode object is built on every mode update, whatever FormulaMode is.
            _mode = new PowerPointActiveFieldMode();
        }
    }

    /// <summary>
    /// An options model for editing PowerPoint active field modes that does not have dates/headers, reference, or real time.
    /// </summary>
    public class PowerPointEditOptionsViewModel : PowerPointInsertOptionsViewModel
    {
        public PowerPointEditOptionsViewModel()
            : this(new Parameters())
        {
        }

        /// <summary>
        /// Editing uses a plain FormulaOptionsModel in place of the settings-based default options.
        /// </summary>
        public PowerPointEditOptionsViewModel(Parameters parameters)
            : base(parameters, new FormulaOptionsModel())
        {

        }

        /// <summary>
        /// Powerpoint formulas currently don't support getting dates and headers.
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
