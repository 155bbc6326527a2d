/*
 * Groups formulas by data type: each entry in SourceTypes becomes a top-level group, so a formula
 * can appear under several types. AllowEmptySearch is false here too.
 */
using BelreVo.TaskPane.Panes.Insert.Properties;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class TypeDisplayModeViewModel : TreeDisplayModeViewModel
    {
        public TypeDisplayModeViewModel(FormulaListViewModel context)
            : base(Resources.GroupByDataType, context)
        {
        }

        /// <summary>
        /// GetGroup reuses a group that already has the name, so formulas of one type gather under
        /// one node.
        /// </summary>
        protected override void GenerateTree()
        {
            foreach (FormulaDefinitionViewModel vm in _context.Formulas)
            {
                foreach (string s in vm.SourceTypes)
                {
                    ViewTree.GetGroup(s).Formulas.Add(vm);
                }
            }
        }

        public override FormulaListViewModel.DisplayModeType DisplayType
        {
            get
            {
                return FormulaListViewModel.DisplayModeType.Type;
            }
        }

        public override bool AllowEmptySearch {
            get {
                return false;
            }
        }
    }
}
