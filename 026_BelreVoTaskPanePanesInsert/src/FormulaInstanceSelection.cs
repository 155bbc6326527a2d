/*
 * Keeps its own list of formula instance view models, which SetList replaces as a whole, and
 * offers counts, index lookups and enumeration over it. A handler attached with
 * SetupOutputChangedEvents stays on the current items until CleanupOutputChangedEvents runs.
 * SetList and ClearList do not detach it, so cleanup should come before the list is replaced.
 * CompareSet tells whether another selection holds the same objects in the same order.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert {
    /// <summary>
    /// A collection of formulas instances with utility functions
    /// and properties to assist in understanding the collection
    /// </summary>
    public class FormulaInstanceSelection : IEnumerable<FormulaInstanceViewModel> {
        /// <summary>
        /// The given items are copied into the internal list after it is cleared, so later changes
        /// to the caller's list are not seen. A null argument leaves the selection empty.
        /// </summary>
        public void SetList(List<FormulaInstanceViewModel> formulaInstanceViewModels) {
            ClearList();
            if (formulaInstanceViewModels != null) {
                _formulaInstanceViewModels.AddRange(formulaInstanceViewModels);
            }
        }
        public void ClearList() {
            _formulaInstanceViewModels.Clear();
        }
        public bool IsSingleFormula => Count == 1;
        public int Count => _formulaInstanceViewModels.Count;
        /// <summary>
        /// Returns the only item when Count is exactly 1. It returns null for zero items or for
        /// several.
        /// </summary>
        public FormulaInstanceViewModel GetSingleFormla() {
            if (!IsSingleFormula) {
                return null;
            }
            return _formulaInstanceViewModels[0];
        }
        /// <summary>
        /// A negative index or one at or past Count gives null instead of throwing.
        /// </summary>
        public FormulaInstanceViewModel GetFormula(int index) {
            if (index >= 0 && index < Count) {
                return _formulaInstanceViewModels[index];
            }
            return null;
        }
        public void SetupOutputChangedEvents(EventHandler eventHandler) {
            foreach (var vm in _formulaInstanceViewModels) {
                vm.OutputChanged += eventHandler;
            }
        }
        public void CleanupOutputChangedEvents(EventHandler eventHandler) {
            foreach (var vm in _formulaInstanceViewModels) {
                vm.OutputChanged -= eventHandler;
            }
        }
        /// <summary>
        /// An empty selection gives false. Otherwise it is true only if every item's definition
        /// lists "Custom Formulas" among its source types.
        /// </summary>
        public bool AreCustomFormulas {
            get {
                if (Count == 0) {
                    return false;
                }
                foreach (var vm in _formulaInstanceViewModels) {
                    if (!vm.Definition.SourceTypes.Contains("Custom Formulas")) {
                        return false;
                    }
                }
                return true;
            }
        }
        public bool CompareSet(FormulaInstanceSelection other) {
            if (other == null) {
                return false;
            }
            return CompareSet(other._formulaInstanceViewModels);
        }

        /// <summary>
        /// Items match by reference and by position, so [a, b] against [b, a] gives false.
        /// </summary>
        public bool CompareSet(List<FormulaInstanceViewModel> other) {
            if (other == null) {
                return false;
            }
            if (Count != other.Count) {
                return false;
            }

            for(int i = 0; i < Count; i++) {
                if ( !ReferenceEquals(GetFormula(i), other[i]) ) {
                    return false;
                }
            }

            return true;
        }

        #region IEnumerable<FormulaInstanceViewModel> Members
        public IEnumerator<FormulaInstanceViewModel> GetEnumerator() {
            return _formulaInstanceViewModels.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator() {
            return _formulaInstanceViewModels.GetEnumerator();
        }
        #endregion

        /// <summary>
        /// The list is created once and only cleared and refilled, never reassigned.
        /// </summary>
        private readonly List<FormulaInstanceViewModel> _formulaInstanceViewModels = new List<FormulaInstanceViewModel>();
    }
}
