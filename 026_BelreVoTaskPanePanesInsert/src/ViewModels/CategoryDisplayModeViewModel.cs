/*
 * Builds the group tree for the grouped-by-category display mode from the context's formulas. When
 * the context supplies a CategoryTree, GenerateTree indexes formulas by name and walks that tree
 * recursively through GenerateSubCategory. Otherwise it files each formula under the group path in
 * each of its own categories. Groups are fetched or created through GetGroup starting from
 * ViewTree.
 */
using System.Collections.Generic;
using System.Windows;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Properties;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class CategoryDisplayModeViewModel : TreeDisplayModeViewModel
    {
        /// <summary>
        /// Number of placements made by the last GenerateTree, which resets it. A formula filed in
        /// two categories counts twice.
        /// </summary>
        private int _formulaCount;

        public CategoryDisplayModeViewModel(FormulaListViewModel context)
            : base(Resources.GroupByCategory, context)
        {
        }

        public override FormulaListViewModel.DisplayModeType DisplayType
        {
            get
            {
                return FormulaListViewModel.DisplayModeType.Category;
            }
        }

        public override int FormulaCount
        {
            get
            {
                return this._formulaCount;
            }
        }

        /// <summary>
        /// count is passed by ref, so placements in nested categories add up in the caller's
        /// variable, here _formulaCount itself.
        /// </summary>
        private void GenerateSubCategory(Dictionary<string, FormulaDefinitionViewModel> formulaDictionary, FormulaCategoryInfo formulaCategory,
            GroupViewModel groupViewModel, ref int count)
        {
            var group = groupViewModel.GetGroup(formulaCategory.Name);
            // A non-null Formulas list wins: that node's SubCategories are then not visited, even
            // when Formulas is empty.
            if (formulaCategory.Formulas != null)
            {
                foreach (var formulaName in formulaCategory.Formulas)
                {
                    // Names not found among the context's formulas are skipped and not counted.
                    if (formulaDictionary.ContainsKey(formulaName))
                    {
                        group.Formulas.Add(formulaDictionary[formulaName]);
                        count++;
                    }
                }
            }
            else if (formulaCategory.SubCategories != null)
            {
                foreach (var subFormulaCategory in formulaCategory.SubCategories)
                {
                    GenerateSubCategory(formulaDictionary, subFormulaCategory, group, ref count);
                }
            }
        }

        protected override void GenerateTree()
        {
            this._formulaCount = 0;
            if (this._context.CategoryTree != null)
            {
                var formulaDictionary = new Dictionary<string, FormulaDefinitionViewModel>();
                foreach (var v in this._context.Formulas)
                {
                    // Indexer assignment keeps the last formula when names repeat, where Add would
                    // throw.
                    formulaDictionary[v.Name] = v;
                }

                foreach (var category in this._context.CategoryTree)
                {
                    GenerateSubCategory(formulaDictionary, category, this.ViewTree, ref this._formulaCount);
                }
            }
            else
            {
                foreach (var v in this._context.Formulas)
                {
                    // Formulas whose Categories are null or empty are left out of both the tree
                    // and the count.
                    if (v.Categories != null)
                    {
                        if (v.Categories.Count == 0)
                        {
                            // Don't show
                            continue;
                        }

                        foreach (var cat in v.Categories)
                        {
                            var cur = this.ViewTree;
                            // Each element of a path selects a nested group. For example,
                            // ["Equity","Pricing"] places the formula under ViewTree, then Equity,
                            // then Pricing.
                            foreach (var c in cat)
                            {
                                cur = cur.GetGroup(c);
                            }

                            cur.Formulas.Add(v);
                            this._formulaCount++;
                        }
                    }
                }
            }
        }
    }
}
