/*
 * Ordered set of selected formula definitions, backed by a list. AddFormula skips items already
 * present, but SetFormulas copies the given list as is, duplicates included. Reads by position
 * return null instead of throwing.
 */
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using System.Collections.Generic;
using System.Collections;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class FormulaDefinitionSelection : IEnumerable<FormulaDefinitionViewModel>
    {
        private readonly List<FormulaDefinitionViewModel> _formulaDefinitionViewModels = new List<FormulaDefinitionViewModel>();

        public FormulaDefinitionSelection()
        {
        }

        public int Count => _formulaDefinitionViewModels.Count;

        public void AddFormula(FormulaDefinitionViewModel formulaDefinitionViewModel)
        {
            // Contains uses the list's equality check, so an equal item added twice is stored
            // once.
            if (!_formulaDefinitionViewModels.Contains(formulaDefinitionViewModel))
                _formulaDefinitionViewModels.Add(formulaDefinitionViewModel);
        }

        public void RemoveFormula(FormulaDefinitionViewModel formulaDefinitionViewModel)
        {
            _formulaDefinitionViewModels.Remove(formulaDefinitionViewModel);
        }

        public void SetFormulas(List<FormulaDefinitionViewModel> formulaDefinitionViewModels)
        {
            _formulaDefinitionViewModels.Clear();
            _formulaDefinitionViewModels.AddRange(formulaDefinitionViewModels);
        }

        /// <summary>
        /// Linear scan comparing Name with string ==, which is ordinal and case-sensitive.
        /// </summary>
        public bool HasFormula(string name)
        {
            foreach (FormulaDefinitionViewModel dvm in _formulaDefinitionViewModels)
            {
                if (dvm.Name == name)
                    return true;
            }

            return false;
        }

        public void Clear()
        {
            _formulaDefinitionViewModels.Clear();
        }

        #region


        public bool IsSingleSelection => Count == 1;

        /// <summary>
        /// Null for an empty selection or for two or more items.
        /// </summary>
        public FormulaDefinitionViewModel GetSingleSelection()
        {
            if (IsSingleSelection)
                return _formulaDefinitionViewModels[0];

            return null;
        }

        public FormulaDefinitionViewModel GetFormula(int index)
        {
            // Example: with Count 2, index 2 or -1 returns null.
            if (index < 0 || index >= Count)
                return null;

            return _formulaDefinitionViewModels[index];
        }

        #endregion

        #region

        public IEnumerator<FormulaDefinitionViewModel> GetEnumerator() => _formulaDefinitionViewModels.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _formulaDefinitionViewModels.GetEnumerator();

        #endregion
    }
}
