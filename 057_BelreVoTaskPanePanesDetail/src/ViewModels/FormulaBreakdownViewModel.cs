using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary> View model for individual formula parts</summary>
    public class FormulaBreakdownViewModel : ViewModelBase
    {
        #region Constructors

        /// <summary>Construction initializing for a helps list view model.</summary>
        /// <param name="part">Formula representing a unique aspect of the entire formula</param>
        public FormulaBreakdownViewModel(FormulaInfo part)
        {
            // Not checked for null; HasInfo and Name dereference it.
            _info = part;
        }

        #endregion

        #region Public Interface

        /// <summary>True if there is an item to represent in the info</summary>
        public bool HasInfo { get { return _info.HasInfo; } }

        /// <summary>Name of the part</summary>
        public string Name { get { return _info.Name; } }

        #endregion

        #region Member Variables

        /// <summary>Formula part.</summary>
        private readonly FormulaInfo _info;

        #endregion
    }
}
