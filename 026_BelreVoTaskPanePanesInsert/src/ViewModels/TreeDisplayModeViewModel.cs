/*
 * Base for grouped display modes built on a GroupViewModel tree. Reset throws the old tree away,
 * lets the subclass file the formulas into groups, and then works out counts, tooltips and
 * children before telling the view. Selection returns the biggest selected set found in any one
 * group, and swapping is handed down to the tree.
 */
using System;
using System.Collections.Generic;

using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public abstract class TreeDisplayModeViewModel : DisplayModeViewModel
    {
        /// <summary>
        /// Made on first read; replaced by Clear on every reset.
        /// </summary>
        private GroupViewModel _viewTree;

        public TreeDisplayModeViewModel(string name, FormulaListViewModel context)
            : base(name, context) { }

        protected override void OnDispose()
        {
            if (_viewTree != null)
            {
                _viewTree.Dispose();
            }
            base.OnDispose();
        }

        protected abstract void GenerateTree();

        public GroupViewModel ViewTree
        {
            get
            {
                if (_viewTree == null)
                {
                    _viewTree = new GroupViewModel();
                }
                return _viewTree;
            }
            set
            {
                _viewTree = value;
            }
        }

        /// <summary>
        /// The order matters. GenerateTree must fill the groups first, and the children are cached
        /// when GenerateChildren runs. The ViewTree setter raises no notice, so the view learns of
        /// the new tree only from the final OnPropertyChanged. Errors are logged, not rethrown.
        /// </summary>
        public override void Reset()
        {
            try
            {
                base.Reset();
                Clear();
                GenerateTree();
                ViewTree.UpdateCount();
                ViewTree.UpdateTooltips();
                ViewTree.GenerateChildren();

                OnPropertyChanged("ViewTree");
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }


        public override void Clear()
        {
          base.Clear();
          // Disposing the old tree removes its list groups from their registry before a new root
          // with a fresh registry takes over.
          ViewTree.Dispose();
          ViewTree = new GroupViewModel();
        }

        /// <summary>
        /// Not a union: only the largest selection within one group is returned. Example: group A
        /// with 2 selected and group B with 3 gives B's 3.
        /// </summary>
        public override List<FormulaDefinitionViewModel> GetSelectedFormulas() {
          var largestList = new List<FormulaDefinitionViewModel>();
          // recurse through the tree taking note of the number of capabilities/formulas in each branch
          CheckGroup(ViewTree, ref largestList);
          return largestList;
        }

        // takes note of the largest selection
        private void CheckGroup(GroupViewModel groupViewModel, ref List<FormulaDefinitionViewModel> largestList) {
          if (groupViewModel.Formulas != null && groupViewModel.Formulas.Count > 0) {
            var selectedList = new List<FormulaDefinitionViewModel>();

            foreach (var formula in groupViewModel.Formulas.Formulas) {
              if (formula.IsSelected && !selectedList.Contains(formula)) {
                selectedList.Add(formula);
              }
            }

            // The strict comparison keeps the first group found depth-first on a tie; ref lets the
            // new list replace the caller's.
            if (selectedList.Count > largestList.Count) {
              largestList = selectedList;
            }
          }
          foreach (var subgroup in groupViewModel.Subgroups) {
            CheckGroup(subgroup, ref largestList);
          }
        }
       
        public override void SwapFormulaDefinition(FormulaDefinitionViewModel oldFormula, FormulaDefinitionViewModel newFormula) {
            if (ViewTree != null) {
                ViewTree.SwapFormulaDefinition(oldFormula, newFormula);
            }
        }
    }
}
