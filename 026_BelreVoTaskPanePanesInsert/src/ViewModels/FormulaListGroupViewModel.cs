/*
 * Holds one leaf list of formulas in a grouped tree. Every list group registers itself in a list
 * shared by the whole tree. When a formula in this list is selected, any selection in the other
 * lists is dropped unless it shares a list with a formula of the same name. Dispose and swap keep
 * the FormulaSelected subscriptions and the shared registry in step.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class FormulaListGroupViewModel : ViewModelBase
    {
        /// <summary>
        /// Shared with every other list group of the same tree; the constructor adds this instance
        /// and OnDispose removes it.
        /// </summary>
        private List<FormulaListGroupViewModel> _allFormulaLists;

        private ObservableCollection<FormulaDefinitionViewModel> _formulas;

        public FormulaListGroupViewModel(List<FormulaListGroupViewModel> allFormulaLists)
        {
            _allFormulaLists = allFormulaLists;
            _allFormulaLists.Add(this);
        }

        public ObservableCollection<FormulaDefinitionViewModel> Formulas
        {
            get
            {
                if (_formulas == null)
                {
                    _formulas = new ObservableCollection<FormulaDefinitionViewModel>();
                }
                return _formulas;
            }
        }

        public void Add(FormulaDefinitionViewModel formulaDefinitionViewModel)
        {
            Formulas.Add(formulaDefinitionViewModel);
            // Each formula added through Add gets this group's selection handler, so a formula
            // placed in several groups raises one handler per group.
            formulaDefinitionViewModel.FormulaSelected += FormulaDefinitionViewModelFormulaSelected;
        }

        private void FormulaDefinitionViewModelFormulaSelected(object sender, EventArgs e)
        {
            FormulaDefinitionViewModel vm = sender as FormulaDefinitionViewModel;
            if (vm == null) { return; }

            // Gathers every name from each list that holds a formula with the selected name.
            // Example: lists A={x,y}, B={y,z}, C={w}; selecting y gives {x,y,y,z}, so a selected w
            // in C is cleared and x and z stay.
            List<string> abstractNames = new List<string>();
            foreach (var formulaList in _allFormulaLists)
            {
                List<string> names = new List<string>();
                bool foundFormula = false;
                foreach (var formula in formulaList.Formulas)
                {
                    names.Add(formula.Name);
                    if (formula.Name == vm.Name) { foundFormula = true; }
                }
                if (foundFormula) { abstractNames.AddRange(names); }
            }

            foreach (var list in _allFormulaLists)
            {
                // The sender's own list is never pruned here.
                if (list == this) { continue; }
                foreach (var formula in list.Formulas)
                {
                  if (formula.IsSelected && !abstractNames.Contains(formula.Name))
                    {
                        TPLogger.Info("Deselecting " + formula.Name);
                        formula.IsSelected = false;
                    }
                }
            }
        }

        public int Count
        {
            get
            {
                return Formulas.Count;
            }
        }

        /// <summary>
        /// Unhooks the handlers before clearing, so the removed formulas no longer call back into a
        /// disposed group.
        /// </summary>
        protected override void OnDispose()
        {
            foreach (FormulaDefinitionViewModel vm in Formulas)
            {
                vm.FormulaSelected -= FormulaDefinitionViewModelFormulaSelected;
            }

            Formulas.Clear();
            _allFormulaLists.Remove(this);

            base.OnDispose();
        }

        internal void SwapFormulaDefinition(FormulaDefinitionViewModel oldFormula, FormulaDefinitionViewModel newFormula)
        {
            // Every position that holds the old instance is replaced, and the handler moves to the
            // new one.
            for (int i = 0; i < Formulas.Count; i++)
            {
                if (Formulas[i] == oldFormula)
                {
                    Formulas[i] = newFormula;
                    oldFormula.FormulaSelected -= FormulaDefinitionViewModelFormulaSelected;
                    newFormula.FormulaSelected += FormulaDefinitionViewModelFormulaSelected;
                }
            }
        }
    }
}
