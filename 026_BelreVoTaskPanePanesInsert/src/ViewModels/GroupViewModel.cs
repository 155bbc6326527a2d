/*
 * Node of the grouped formula tree. A node has named subgroups and one list group of its own, and
 * all of them share one registry of list groups. GetGroup finds or adds a child by name. The
 * display mode then calls UpdateCount, UpdateTooltips and GenerateChildren to fill in the label,
 * the tooltip and the cached Children the view binds to. Dispose runs down the tree and drops each
 * list group from the shared registry.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class GroupViewModel : ViewModelBase
    {
        private List<FormulaListGroupViewModel> _allFormulaLists;
        private string _nameWithCount;
        private String _subgroupTooltip;

        private ObservableCollection<GroupViewModel> _subgroups;

        private FormulaListGroupViewModel _formulas;

        private ObservableCollection<Object> _children;

        /// <summary>
        /// Root constructor: starts a fresh registry that every node made through GetGroup below it
        /// then shares.
        /// </summary>
        public GroupViewModel()
        {
            _allFormulaLists = new List<FormulaListGroupViewModel>();
        }

        public GroupViewModel(String name, List<FormulaListGroupViewModel> allFormulaLists)
        {
            Name = name;
            _allFormulaLists = allFormulaLists;
        }

        public String Name
        {
            get;
            private set;
        }

        public string NameWithCount
        {
            get
            {
                return _nameWithCount;
            }
            set
            {
                _nameWithCount = value;
                OnPropertyChanged("NameWithCount");
            }
        }

        public string SubgroupTooltip
        {
            get
            {
                return _subgroupTooltip;
            }
            set
            {
                _subgroupTooltip = value;
                OnPropertyChanged("SubgroupTooltip");
            }
        }

        /// <summary>
        /// Adds this node's formulas to the totals of all nodes below it and sets the label.
        /// Example: "Equity" with 3 own formulas and subgroups holding 2 and 4 shows "Equity (9)".
        /// A formula filed in two groups is counted in each. Reading Formulas creates and registers
        /// an empty list group if none exists.
        /// </summary>
        public int UpdateCount()
        {
            int count = 0;
            if (Formulas != null)
            {
                count += Formulas.Count;
            }
            if (_subgroups != null)
            {
                foreach (var child in _subgroups)
                {
                    count += child.UpdateCount();
                }
            }
            NameWithCount = Name + " (" + count + ")";
            return count;
        }

        public void UpdateTooltips()
        {
            // The tooltip lists the names of the direct subgroups, one per line, and the same is
            // then done for each subgroup; a node without subgroups gets a null tooltip.
            if (Subgroups != null && Subgroups.Count > 0)
            {
                String tooltip = "";
                foreach (var subgroup in Subgroups)
                {
                    if (tooltip != "") { tooltip += "\n"; }
                    tooltip += subgroup.Name;
                    subgroup.UpdateTooltips();
                }
                SubgroupTooltip = tooltip;
            }
            else
            {
                SubgroupTooltip = null;
            }
             
        }

        public ObservableCollection<GroupViewModel> Subgroups
        {
            get
            {
                if (_subgroups == null)
                {
                    _subgroups = new ObservableCollection<GroupViewModel>();
                }
                return _subgroups;
            }
        }

        /// <summary>
        /// Created on first read and registered in the shared list at that point.
        /// </summary>
        public FormulaListGroupViewModel Formulas
        {
            get
            {
                if (_formulas == null)
                {
                    _formulas = new FormulaListGroupViewModel(_allFormulaLists);
                }
                return _formulas;
            }
            set
            {
                _formulas = value;
            }
        }

        /// <summary>
        /// _children is set before GenerateChildren runs, so the Children reads inside it return
        /// this collection instead of recursing.
        /// </summary>
        public ObservableCollection<Object> Children
        {
            get
            {
                if (_children == null)
                {
                    _children = new ObservableCollection<Object>();
                    GenerateChildren();
                }
                return _children;
            }
        }

        /// <summary>
        /// Builds children bottom-up. A node with subgroups shows only the subgroups that end up
        /// with children, and its own formula list is left out. A node with no subgroups shows its
        /// formula list as its single child. Run this after the tree is complete.
        /// </summary>
        public void GenerateChildren()
        {
            Children.Clear();
            if (Subgroups.Count > 0)
            {
                // Append all the subgroup's children
                foreach (GroupViewModel sg in Subgroups)
                {
                    sg.GenerateChildren();
                    if (sg.Children.Count > 0)
                    {
                        Children.Add(sg);
                    }
                }
            }
            else
            {
                Children.Add(Formulas);
            }
        }

        /// <summary>
        /// Match is by exact name; a missing name adds a new subgroup that shares this node's
        /// registry.
        /// </summary>
        public GroupViewModel GetGroup(String name)
        {
            foreach (GroupViewModel sg in this.Subgroups)
            {
                if (sg.Name == name)
                {
                    return sg;
                }
            }
            var group = new GroupViewModel(name, _allFormulaLists);
            Subgroups.Add(group);
            return group;
        } //public GroupViewModel GetGroup(string name)

        /// <summary>
        /// Goes through the whole subtree, so every copy of the old formula is replaced.
        /// </summary>
        public void SwapFormulaDefinition(FormulaDefinitionViewModel oldFormula, FormulaDefinitionViewModel newFormula)
        {
            if (Subgroups != null)
            {
                foreach (var group in Subgroups)
                {
                    group.SwapFormulaDefinition(oldFormula, newFormula);
                }
            }
            if (Formulas != null)
            {
                Formulas.SwapFormulaDefinition(oldFormula, newFormula);
            }
        } //public void SwapFormulaDefinition(FormulaDefinitionViewModel oldFormula, FormulaDefinitionViewModel newFormula)

        protected override void OnDispose()
        {
            // Children are disposed first, so each list group below leaves the shared registry
            // before this node's own list group does.
            foreach (var sgeo in Subgroups)
            {
                sgeo.Dispose();
            }
            Formulas.Dispose();
            Subgroups.Clear();
            Children.Clear();
            base.OnDispose();
        }
    }
}
