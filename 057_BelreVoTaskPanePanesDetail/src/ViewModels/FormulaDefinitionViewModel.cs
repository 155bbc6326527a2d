using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.TaskPane.FuelService.Models;
using static BelreVo.TaskPane.FuelService.Models.Formula;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary> Individual parts of the formula definition.</summary>
    public class FormulaDefinitionViewModel : TreeViewViewModelBase
    {
        #region Constructors

        /// <summary> Construction returns a parent view model (for individual definitions) </summary>
        public FormulaDefinitionViewModel() : base(true) { }

        /// <summary> Construction returns the comparison of definitions for a parent and the child (overridden definition)</summary>
        public FormulaDefinitionViewModel(FormulaDefinitionViewModel parent, FormulaInfo info) : base(parent, true)
        {
            // A name node holds no text itself; its single child, created next, carries the
            // definition.
            Name = info.Name; 
            Definition = String.Empty; DescriptionSegments = null;
            // The child adds itself to this node through the base constructor, so the instance is
            // not stored.
            new FormulaDefinitionViewModel(this, info.FullDescription, info.DescriptionSegments);
        }

        /// <summary> 
        /// Private construction returns a view model for an individual definition which may represent coming from
        /// the parent or child respectively. 
        /// </summary>
        private FormulaDefinitionViewModel(FormulaDefinitionViewModel parent, string definition, List<DescriptionSegment> descriptionSegments) : base(parent, true)
        {
            // A leaf has an empty name; the view shows the segments if there are any and otherwise
            // falls back to the plain text.
            Name = string.Empty; Definition = definition; DescriptionSegments = descriptionSegments;
        }

        #endregion

        #region Properties

        /// <summary>Name of the part if any.</summary>
        public string Name { get; private set; }

        /// <summary>Description of the part.</summary>
        public string Definition { get; private set; }

        /// <summary> The segments of the description derived from the JSON data. </summary>
        public List<DescriptionSegment> DescriptionSegments { get; private set; }

        /// <summary> Returns whether there are any segments to show. </summary>
        public bool HasDescriptionSegments 
        { 
            // Null and empty lists count the same, and both lead to the plain text fallback.
            get { return DescriptionSegments != null && DescriptionSegments.Count > 0; } 
        }

        /// <summary> Returns whether to fallback to the plain text format definition. </summary>
        public bool ShouldShowDefinitionFallback
        {
            get { return !HasDescriptionSegments && !String.IsNullOrEmpty(Definition); }
        }

        /// <summary>Difinitions can be expanded/collapsed if there any results/children in the subtree.</summary>
        public override bool CanExpandCollapseAll { get { return Children.Count > 0; } }

        /// <summary>When formula definition is carved in the tree view we add copy formular definition option.</summary>
        public override bool CanCopyAll { get { return true; } }

        /// <summary> Usage log prefix for formula definition logging</summary>
        protected override string UsageLogPrefix { get { return "DetailFormulaDefinition"; } }

        #endregion

        #region Methods

        /// <summary>
        /// Copies formula and definition from tree view child items.
        /// </summary>
        protected override void CopyAllImpl()
        {
            // Walks the name nodes of the root and takes the first child of each as the definition
            // text.
            StringBuilder textToCopy = new StringBuilder();
            foreach (TreeViewViewModelBase innerChild in Children)
            {
                FormulaDefinitionViewModel innerFormulaDefinitionViewModel = innerChild as FormulaDefinitionViewModel;
                // Name nodes without a child are skipped, so they add nothing to the copied text.
                if (innerFormulaDefinitionViewModel == null || !innerFormulaDefinitionViewModel.HasChildren)
                {
                    continue;
                }

                FormulaDefinitionViewModel innerChildFormulaDefinitionViewModel = innerFormulaDefinitionViewModel.Children[0]
                    as FormulaDefinitionViewModel;
                if (innerChildFormulaDefinitionViewModel == null)
                {
                    continue;
                }

                // Each entry is the name, a blank line, and the definition, for example "Sales",
                // "", "Total revenue".
                textToCopy.AppendLine(innerFormulaDefinitionViewModel.Name)
                    .AppendLine()
                    .AppendLine(innerChildFormulaDefinitionViewModel.Definition);
            }
            // With no usable children this sets the clipboard to an empty string.
            Clipboard.SetText(textToCopy.ToString());
        }
        #endregion

        #region ICommands
        /// <summary>
        /// The command is created on first access and reused after that.
        /// </summary>
        private ICommand _launchOnlineAssistantCommand;

        /// <summary> Launches an online assistant page on the default browser. </summary>
        public ICommand LaunchOnlineAssistantCommand 
        { 
            get { return _launchOnlineAssistantCommand ?? (_launchOnlineAssistantCommand = DescriptionSegmentHelper.CreateLaunchOnlineAssistantCommand()); }
        }
        #endregion
    }
}
