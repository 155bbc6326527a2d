/*
 * Groups formulas by source: each name in a formula's Sources becomes a top-level group, so a
 * formula with two sources shows up under both. Unlike the list mode, it returns false for
 * AllowEmptySearch.
 */
using BelreVo.TaskPane.Panes.Insert.Properties;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class SourceDisplayModeViewModel : TreeDisplayModeViewModel
    {
        public SourceDisplayModeViewModel(FormulaListViewModel context) : 
            base(Resources.GroupBySource, context)
        {
        }

        /// <summary>
        /// GetGroup finds or makes each group on the root, so groups appear in the order their
        /// names are first met.
        /// </summary>
        protected override void GenerateTree()
        {
            foreach (FormulaDefinitionViewModel vm in _context.Formulas)
            {
                foreach (string s in vm.Sources)
                {
                    ViewTree.GetGroup(s).Formulas.Add(vm);
                }
            }
        }

        public override FormulaListViewModel.DisplayModeType DisplayType
        {
            get
            {
                return FormulaListViewModel.DisplayModeType.Source;
            }
        }

        public override bool AllowEmptySearch
        {
            get
            {
                return false;
            }
        }
    }
}
