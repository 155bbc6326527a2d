using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Text;
using System.Windows;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary>
    /// View model for a respective <see cref="RelatedFormulasViewModel"/> node in the <see cref="DetailPaneView"/> Related Formulas TreeView.
    /// </summary>
    public class RelatedFormulasViewModel : TreeViewViewModelBase
    {
        #region Constructors

        /// <summary>Construction initializing for a related formulas view model.</summary>
        public RelatedFormulasViewModel(TreeViewViewModelBase parent, bool isExpanded, AuditPart data)
            : base(parent, isExpanded)
        {
            // Only the name is taken from data; children are added elsewhere.
            Name = data.FqlFormula;
        }

        /// <summary>Construction initializing for a top level related formulas view model.</summary>
        public RelatedFormulasViewModel(bool isExpanded, AuditPart data)
            : base(isExpanded)
        {
            Name = data.FqlFormula;
        }

        #endregion

        #region Public Interface

        /// <summary>
        /// Fql formula name
        /// </summary>
        public string Name { get; private set; }

        /// <summary>
        /// When "Copy All" context menu option is clicked in Related Formula carved tree views and their children are copied here.
        /// </summary>
        public override bool CanCopyAll
        {
            get { return true; }
        }

        protected override string UsageLogPrefix { get { return "DetailRelatedFormulas"; } }

        /// <summary> The node and all of its descendents in the greater tree will be removed if the text of the node
        /// is equal to the text of an ancestor of the node - BVTFB0041556 </summary>
        public void RemoveDuplicateChildren()
        {
            // Keeps the first child for each name among siblings and drops later duplicates along
            // with their subtrees, then repeats at each level.
            ObservableCollection<TreeViewViewModelBase> children = new ObservableCollection<TreeViewViewModelBase>();
            Collection<string> resultListings = new Collection<string>();
            foreach (TreeViewViewModelBase treeViewViewModelBase in Children)
            {
                RelatedFormulasViewModel relatedFormula = treeViewViewModelBase as RelatedFormulasViewModel;
                // Children of any other type are dropped from the rebuilt list.
                if (relatedFormula != null && !resultListings.Contains(relatedFormula.Name))
                {
                    resultListings.Add(relatedFormula.Name);
                    // only add unique results
                    children.Add(relatedFormula);
                    relatedFormula.RemoveDuplicateChildren();
                }
            }
            // Replaces the collection instead of editing it in place, so the view rebinds to the
            // new list.
            Children = children;
        }
        #endregion

        #region Methods

        /// <summary> The node and all of its descendants will be expanded or collapsed 
        /// when user clicks on the Expand/Collapse All button. INST5345439  </summary>
        /// <param name="isExpanded">true to expand node otherwise false</param>
        public void ExpandChildren(bool isExpanded)
        {
            foreach (TreeViewViewModelBase child in Children)
            {
                // Each child is set, then its own descendants.
                child.IsExpandedWithNoUsageLogging = isExpanded;
                RelatedFormulasViewModel relatedFormula = child as RelatedFormulasViewModel;
                if (relatedFormula != null) relatedFormula.ExpandChildren(isExpanded);
            }
        }

        /// <summary> Copies all the formulas from the tree view This include the top node + all of its descendants. </summary>
        protected override void CopyAllImpl()
        {          
            // The formulas are listed depth first, with the node before its children.
            List<string> formulas = new List<string>();
            // Get all the children from top to bottom.
            GetAllFormulaNames(ref formulas);
            // If there are no formulas don't waste the users time.
            if (formulas.Count == 0)
            {
                // An empty tree leaves the clipboard unchanged.
                return;
            }
            // Build the list of all formulas into one string
            StringBuilder builder = new StringBuilder();
            foreach (string formula in formulas)
            {
                builder.AppendLine(formula);
            }

            // Copy all the formulas to the clipboard
            Clipboard.SetText(builder.ToString());
        }

        /// <summary> Gets all of the formulas from the top and from all of it's children
        /// in the node and copies them to the clipboard. </summary>
        /// <param name="formulas">The out params to hold all the formulas from the top and all the children.</param>
        private void GetAllFormulaNames(ref List<string> formulas)
        {
            // Get the top most node formula.
            if (!string.IsNullOrEmpty(Name)) formulas.Add(Name);

            // Get all the child node formulas.
            foreach (TreeViewViewModelBase t in Children)
            {
                RelatedFormulasViewModel child = t as RelatedFormulasViewModel;
                if (child != null)
                {
                    child.GetAllFormulaNames(ref formulas);
                }
            }
        }

        #endregion
    }
}
