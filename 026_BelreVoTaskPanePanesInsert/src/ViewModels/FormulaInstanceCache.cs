/*
 * Indexes formula instance view models by their FqlOutput text, grouping instances whose outputs
 * are equal. Each added instance is subscribed to OutputChanged, so it moves to the matching group
 * when its output changes, and removal prunes any group left empty. Lookups match either FqlOutput
 * or DisplayedOutputValue, and the bulk update methods walk every stored instance. Clear
 * unsubscribes and disposes every instance, so the cache owns what it holds.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class FormulaInstanceCache
    {
        private Dictionary<string, List<FormulaInstanceViewModel>> _formulaInstanceCache = new Dictionary<string, List<FormulaInstanceViewModel>>();

        public void AddFormula(FormulaInstanceViewModel formulaInstanceViewModel)
        {
            // Removing first keeps an instance in only one group and subscribed only once, even
            // when it is added again.
            RemoveFormula(formulaInstanceViewModel);
            if (!_formulaInstanceCache.ContainsKey(formulaInstanceViewModel.FqlOutput))
            {
                _formulaInstanceCache[formulaInstanceViewModel.FqlOutput] = new List<FormulaInstanceViewModel>();
            }
            formulaInstanceViewModel.OutputChanged += UpdateKey;
            _formulaInstanceCache[formulaInstanceViewModel.FqlOutput].Add(formulaInstanceViewModel);
        }
        private void RemoveFormula(FormulaInstanceViewModel formulaInstanceViewModel)
        {
            foreach (var list in _formulaInstanceCache.Values)
            {
                if (list.Contains(formulaInstanceViewModel))
                {
                    formulaInstanceViewModel.OutputChanged -= UpdateKey;
                    list.Remove(formulaInstanceViewModel);
                }
            }
            // Iterates a snapshot because empty groups are removed from the dictionary inside the
            // loop.
            foreach (var pair in _formulaInstanceCache.ToList())
            {
                if (pair.Value.Count == 0)
                {
                    _formulaInstanceCache.Remove(pair.Key);
                }
            }
        }
        public FormulaInstanceViewModel GetFormula(string output)
        {
            List<FormulaInstanceViewModel> list = GetFormulas(output);
            if (list == null || list.Count == 0)
            {
                return null;
            }
            // The first instance of the matching group, or null when nothing matches.
            return list[0];
        }
        /// <summary>
        /// Returns the stored group itself, not a copy, for the first instance that matches either
        /// output form; null when none matches.
        /// </summary>
        public List<FormulaInstanceViewModel> GetFormulas(string output)
        {
            foreach (var list in _formulaInstanceCache.Values)
            {
                foreach (var viewModel in list)
                {
                    if (viewModel.FqlOutput == output || viewModel.DisplayedOutputValue == output)
                    {
                        return list;
                    }
                }
            }
            return null;
        }
        private void UpdateKey(object sender, System.EventArgs e)
        {
            var fvm = sender as FormulaInstanceViewModel;
            if (fvm == null) { return; }
            // Re-adding files the instance under its current FqlOutput.
            RemoveFormula(fvm);
            AddFormula(fvm);
        }
        
        public void Clear()
        {
            foreach (var list in _formulaInstanceCache.Values)
            {
                foreach (var item in list)
                {
                    item.OutputChanged -= UpdateKey;
                    // Each instance is disposed as it leaves the cache.
                    item.Dispose();
                }
            }
            _formulaInstanceCache.Clear();
        }
        
        /// <summary>
        /// Because of ConditionalAttribute, calls to this method are compiled out unless
        /// DEBUG_FORMULA_INSTANCE_CACHE is defined.
        /// </summary>
        [System.Diagnostics.Conditional("DEBUG_FORMULA_INSTANCE_CACHE")]
        public void PringDebugInfo(string action)
        {
            TPLogger.Info("Formula Instance Cache Contents: (" + action + ")");
            foreach (var kvp in _formulaInstanceCache)
            {
                foreach (var item in kvp.Value)
                {
                    TPLogger.Info("Key:" + kvp.Key + ", Name:" + item.Definition.Name);
                }
            }
            TPLogger.Info("Done.");
        }

        internal void UpdateReferences()
        {
            try
            {
                // Snapshots are iterated because an update that raises OutputChanged lets
                // UpdateKey move instances between groups during the loop.
                foreach (var list in _formulaInstanceCache.Values.ToList())
                {
                    foreach (var formula in list.ToList())
                    {
                        formula.UpdateReferenceValues();
                    }
                }
            }
            catch (System.Exception e)
            {
                // Any exception is logged and swallowed, which skips the instances not yet
                // updated.
                TPLogger.Error(e);
            }
        }

        internal void UpdateMode(ModeBase mode)
        {
            // Uses the same snapshot pattern, but exceptions are not caught here.
            foreach (var list in _formulaInstanceCache.Values.ToList())
            {
                foreach (var formula in list.ToList())
                {
                    formula.UpdateMode(mode);
                }
            }
        }

        internal void ReplaceReferences(List<System.Tuple<string, string>> idReplacementList)
        {
            // Uses the same snapshot pattern; each pair in the list is handed to every instance.
            foreach (var list in _formulaInstanceCache.Values.ToList())
            {
                foreach (var formula in list.ToList())
                {
                    formula.ReplaceReferenceNames(idReplacementList);
                }
            }
        }
    }
}
