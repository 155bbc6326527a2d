/*
 * Fills a DataGrid's columns from a collection set on an attached property. Setting the property
 * rebuilds the grid's columns from the new value. If the collection raises CollectionChanged, the
 * grid is rebuilt from it in full. A null value leaves the grid with no columns.
 */
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin
{
    /// <summary>
    /// Gives a DataGrid its columns from a collection the view model keeps (the data view's
    /// series columns): the grid shows the collection's columns and follows its changes; null
    /// clears them.
    /// </summary>
    internal static class DataGridColumnsBehavior
    {
        public static readonly DependencyProperty BindableColumnsProperty = DependencyProperty.RegisterAttached(
            "BindableColumns",
            typeof(IEnumerable<DataGridColumn>),
            typeof(DataGridColumnsBehavior),
            new UIPropertyMetadata(null, OnBindableColumnsChanged));

        public static void SetBindableColumns(DataGrid dataGrid, IEnumerable<DataGridColumn> columns)
        {
            dataGrid.SetValue(BindableColumnsProperty, columns);
        }

        public static IEnumerable<DataGridColumn> GetBindableColumns(DataGrid dataGrid)
        {
            return (IEnumerable<DataGridColumn>)dataGrid.GetValue(BindableColumnsProperty);
        }

        private static void OnBindableColumnsChanged(DependencyObject d, DependencyPropertyChangedEventArgs args)
        {
            var dataGrid = (DataGrid)d;
            Reset(dataGrid, args.NewValue as IEnumerable<DataGridColumn>);
            if (args.NewValue is INotifyCollectionChanged newColumns)
            {
                newColumns.CollectionChanged += (s, e) =>
                {
                    // This check lets only the collection the grid currently holds trigger a
                    // rebuild, so changes to a collection it has since replaced are ignored.
                    if (GetBindableColumns(dataGrid) == s)
                    {
                        // The rebuild does not apply each change one by one, so adds, removals and
                        // moves all take the same path.
                        Reset(dataGrid, (IEnumerable<DataGridColumn>)s);
                    }
                };
            }
        }

        private static void Reset(DataGrid dataGrid, IEnumerable<DataGridColumn> columns)
        {
            // Clearing first makes the grid match the collection exactly and in its order: a
            // collection of three columns leaves three, whatever the grid held before.
            dataGrid.Columns.Clear();
            foreach (var column in columns ?? Enumerable.Empty<DataGridColumn>())
            {
                dataGrid.Columns.Add(column);
            }
        }
    }
}
