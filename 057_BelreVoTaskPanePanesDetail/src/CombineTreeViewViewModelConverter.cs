/*
 * Flattens the tree view models delivered by a WPF multi-binding into a single new root whose
 * Children list holds every node, parents ahead of their descendants. Each bound value may be one
 * view model or a collection of them. Convert hands both cases to a recursive helper, and any
 * exception is logged and turned into a null result.
 */
using BelreVo.TaskPane.Lib;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Data;

namespace BelreVo.TaskPane.Panes.Detail
{

    public class CombineTreeViewViewModelConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                ConcreteTreeTreeViewModelBase ret = new ConcreteTreeTreeViewModelBase();
                foreach (object value in values)
                {
                    // DependencyProperty.UnsetValue arrives from bindings that have not produced a
                    // value yet; such inputs are skipped, as null ones are.
                    if (value != null && value != DependencyProperty.UnsetValue)
                    {
                        TreeViewViewModelBase viewModel = value as TreeViewViewModelBase;
                        if (viewModel == null)
                        {
                            //try to cast to collection
                            IEnumerable<TreeViewViewModelBase> collection = value as IEnumerable<TreeViewViewModelBase>;
                            // A value that is neither a single view model nor a collection of them
                            // casts to null here, and the helper returns without adding anything.
                            AddCollectionOfTreeViewModelBasesToReturnedObject(ret, collection);
                        }
                        else
                        {
                            ret.Children.Add(viewModel);
                            // Example: input A with child B, and B with child C, gives root
                            // Children A, B, C.
                            AddCollectionOfTreeViewModelBasesToReturnedObject(ret, viewModel.Children);
                        }
                    }
                }
                return ret;
            }
            catch (Exception stex)
            {
                TPLogger.Error(stex);
            }
            // Reached only after an exception was logged; the binding then receives null.
            return null;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Adds each item and then, recursively, its own children, depth first; a node reachable
        /// from two inputs is added once for each.
        /// </summary>
        private static void AddCollectionOfTreeViewModelBasesToReturnedObject(TreeViewViewModelBase returned, IEnumerable<TreeViewViewModelBase> collection)
        {
            if (collection == null || collection.Count() == 0)
                return;
            foreach (TreeViewViewModelBase viewModel in collection)
            {
                returned.Children.Add(viewModel);
                AddCollectionOfTreeViewModelBasesToReturnedObject(returned, viewModel.Children);
            }
        }
    }
}
