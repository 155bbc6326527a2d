/*
 * Flat display mode that shows every formula of the context in one list.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Properties;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class ListDisplayModeViewModel : DisplayModeViewModel
    {
        /// <summary>
        /// Created on first read without a change notice; the setter raises ViewList, and Clear
        /// uses it to replace the collection.
        /// </summary>
        private ObservableCollection<FormulaDefinitionViewModel> _viewList;

        /// <summary>
        /// Uses the List resource text as the display name.
        /// </summary>
        public ListDisplayModeViewModel(FormulaListViewModel context) : this(Resources.List, context) { }

        public ListDisplayModeViewModel(String name, FormulaListViewModel context)
            : base(name, context) { }

        public override FormulaListViewModel.DisplayModeType DisplayType
        {
            get
            {
                return FormulaListViewModel.DisplayModeType.List;
            }
        }

        public virtual ObservableCollection<FormulaDefinitionViewModel> ViewList
        {
            get
            {
                return _viewList ?? (_viewList = new ObservableCollection<FormulaDefinitionViewModel>());
            }
            set
            {
                _viewList = value;
                OnPropertyChanged("ViewList");
            }
        }

        /// <summary>
        /// Clear swaps in an empty ViewList before PopulateList fills it, so a reset rebuilds the
        /// list in context order. Errors are logged and leave the list as far as it got.
        /// </summary>
        public override void Reset()
        {
            try
            {
                base.Reset();
                Clear();
                PopulateList(ViewList);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public override void Clear()
        {
            base.Clear();
            ViewList = new ObservableCollection<FormulaDefinitionViewModel>();
        }

        /// <summary>
        /// Syncs the given list with the context and keeps its order. First it removes and
        /// deselects the items the context no longer has. Then it adds the missing ones at the end.
        /// Example: list [a,b,c] with context [a,c,d] turns into [a,c,d], and b is unselected.
        /// </summary>
        protected virtual void PopulateList(ObservableCollection<FormulaDefinitionViewModel> list) {
            try {
                for (Int32 i = 0; i < list.Count; i++) {
                    FormulaDefinitionViewModel vm = list[i];
                    if (!_context.Formulas.Contains(vm)) {
                        vm.IsSelected = false;
                        // i is stepped back so the item that shifted into the freed slot is
                        // checked too.
                        list.RemoveAt(i--);
                    }
                }

                foreach (FormulaDefinitionViewModel vm in _context.Formulas) {
                    if (!list.Contains(vm)) {
                        list.Add(vm);
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the selected items in list order, each at most once.
        /// </summary>
        public override List<FormulaDefinitionViewModel> GetSelectedFormulas() {
          var list = new List<FormulaDefinitionViewModel>();
          foreach (var formula in ViewList) {
            if (formula.IsSelected && !list.Contains(formula)) {
              list.Add(formula);
            }
          }
          return list;
        }
        
        /// <summary>
        /// Replaces by reference at every position; the ViewList getter never returns null, so this
        /// check always passes.
        /// </summary>
        public override void SwapFormulaDefinition(FormulaDefinitionViewModel oldFormula, FormulaDefinitionViewModel newFormula) {
            if (ViewList == null) {
                return;
            }

            for (Int32 i = 0; i < ViewList.Count; i++) {
                if (ViewList[i] == oldFormula) {
                    ViewList[i] = newFormula;
                }
            }
        }
    }
}
