/*
 * Abstract base for one way of showing the formulas held by a shared FormulaListViewModel.
 * Subclasses give the mode type, rebuild their view in Reset, collect the selected formulas and
 * swap a definition in place. All of them read from the same _context.
 */
using System.Collections.Generic;

using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public abstract class DisplayModeViewModel : ViewModelBase
    {
        private bool _isSelected;

        /// <summary>
        /// The shared formula list that every display mode is built from.
        /// </summary>
        protected FormulaListViewModel _context;

        public abstract FormulaListViewModel.DisplayModeType DisplayType
        {
            get;
        }

        public abstract void SwapFormulaDefinition(FormulaDefinitionViewModel oldFormula, FormulaDefinitionViewModel newFormula);
        public abstract List<FormulaDefinitionViewModel> GetSelectedFormulas();
        public FiltersViewModel Filter
        {
            get;
            set;
        }

        public bool IsSelected
        {
            get
            {
                return _isSelected;
            }
            set
            {
                _isSelected = value;
                OnPropertyChanged("IsSelected");
            }
        }
        
        /// <summary>
        /// Counts every formula in the context, whether or not this mode's view shows it.
        /// </summary>
        public virtual int FormulaCount
        {
            get
            {
                return this._context.Formulas.Count;
            }
        } //public int FormulaCount


        protected DisplayModeViewModel(string name, FormulaListViewModel context)
        {
            DisplayName = name;
            _context = context;
        } //protected DisplayModeViewModel(string name, FormulaListViewModel context)

        /// <summary>
        /// Only logs; overrides call this first and then rebuild their own view.
        /// </summary>
        public virtual void Reset()
        {
            TPLogger.Info("Reseting Display for " + DisplayName);
        }

        public virtual void Clear()
        {
        }

        /// <summary>
        /// Defaults to true; the grouped modes override it to return false.
        /// </summary>
        public virtual bool AllowEmptySearch
        {
            get
            {
                return true;
            }
        }
    }
}
