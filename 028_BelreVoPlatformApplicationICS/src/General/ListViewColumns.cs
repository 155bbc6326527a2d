using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Helper class to deal with dynamic listview columns
    /// </summary>
    public class ListViewColumns : DependencyObject
    {
        /// <summary>
        /// This property signals to the class that it should take action
        /// </summary>
        /// <remarks>This property is the public interface used to
        /// pass style information</remarks>
        public static readonly DependencyProperty StretchProperty =
            DependencyProperty.RegisterAttached("Stretch",
                                                typeof(bool),
                                                typeof(ListViewColumns),
                                                new UIPropertyMetadata(true, null, OnCoerceStretch));

        /// <summary>
        /// Returns the value of the stretch property
        /// </summary>
        /// <param name="obj">The object that has the property</param>
        /// <returns>The value of the property</returns>
        public static bool GetStretch(DependencyObject obj)
        {
            return (bool)obj.GetValue(StretchProperty);
        }

        /// <summary>
        /// Sets the value of the property
        /// </summary>
        /// <param name="obj">The object to set the property on</param>
        /// <param name="value">The value to set the property to</param>
        public static void SetStretch(DependencyObject obj, bool value)
        {
            obj.SetValue(StretchProperty, value);
        }

        /// <summary>
        /// Coerces the stretch property
        /// </summary>
        /// <param name="source">The source</param>
        /// <param name="value">The value</param>
        /// <returns>Coerced value</returns>
        public static object OnCoerceStretch(DependencyObject source, object value)
        {
            // Coercion runs on each value change, so the handlers are added again every time
            // Stretch is set.
            ListView lv = source as ListView;
            if (!(source is ListView))
                throw new ArgumentException("This property may only be used on ListViews");

            lv.Loaded += new RoutedEventHandler(lv_Loaded);
            lv.SizeChanged += new SizeChangedEventHandler(lv_SizeChanged);

            return value;
        }

        /// <summary>
        /// Finds a child of a given type that is closest to the root of the parent object
        /// </summary>
        /// <typeparam name="ChildType">The type of child to find</typeparam>
        /// <param name="obj">The parent to search down</param>
        /// <returns>The found child or null</returns>
        public static ChildType FindVisualChild<ChildType>(DependencyObject obj)
            where ChildType : DependencyObject
        {
            // Find the number of children the parent has
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(obj); i++)
            {
                // Fetch the child
                var child = VisualTreeHelper.GetChild(obj, i);
                // The search is depth-first, so a match deep in an earlier branch wins over a
                // shallower match in a later branch.
                if (child != null && child is ChildType)
                    return (ChildType)child;

                //continue look at the children's children
                var childOfChild = FindVisualChild<ChildType>(child);
                if (childOfChild != null)
                    return childOfChild;
            }

            //ventured down every branch and did not find what we were looking
            return null;
        }

        /// <summary>
        /// Finds a parent of a given type that is closest to the object
        /// </summary>
        /// <typeparam name="ParentType">The type of parent to find</typeparam>
        /// <param name="obj">The child to search up</param>
        /// <returns>The found child or null</returns>
        public static ParentType FindVisualParent<ParentType>(DependencyObject obj)
            where ParentType : DependencyObject
        {
            // Only the visual tree is walked. Elements without a visual parent give null.
            var parent = VisualTreeHelper.GetParent(obj);

            if (parent != null)
            {
                if (parent is ParentType)
                    return (ParentType)parent;
                else
                    return FindVisualParent<ParentType>(parent);
            }

            //no support for logical trees

            //tried every branch and did not find a parent proper type
            return null;
        }

        /// <summary>
        /// Swoops in when the vertical scroll bar shows or hides
        /// </summary>
        private static void ScrollViewer_ComputedVerticalScrollBarVisibilityChanged(object sender, EventArgs e)
        {
            var scrollViewer = sender as ScrollViewer;
            if (scrollViewer != null)
            {
                var parent = FindVisualParent<ListView>(scrollViewer);
                // Scrollbar visibility can change before load. Resizing is skipped until the list
                // is loaded.
                if (parent != null && parent.IsLoaded)
                    SetColumnWidths(parent);
            }
        }

        /// <summary>
        /// Call back for size changes
        /// </summary>
        private static void lv_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            ListView lv = sender as ListView;
            if (lv != null && lv.IsLoaded)
                SetColumnWidths(lv);
        }

        /// <summary>
        /// Call back for load event
        /// </summary>
        private static void lv_Loaded(object sender, RoutedEventArgs e)
        {
            ListView lv = sender as ListView;
            if (lv != null)
            {
                SetColumnWidths(lv);

                DependencyPropertyDescriptor dpd = DependencyPropertyDescriptor.FromProperty(
                                                        ScrollViewer.ComputedVerticalScrollBarVisibilityProperty,
                                                        typeof(ScrollViewer));

                // The ScrollViewer exists only after the template is applied, so the hook-up
                // happens on Loaded. A reload adds the handler again.
                var scrollViewer = FindVisualChild<ScrollViewer>(lv);
                if (scrollViewer != null)
                    dpd.AddValueChanged(scrollViewer, new EventHandler(ScrollViewer_ComputedVerticalScrollBarVisibilityChanged));
            }
        }
        /// <summary>
        /// Columns whose original Width is NaN (Auto) share the space that remains. The first call
        /// saves the original widths in listView.Tag, and later calls use them.
        /// </summary>
        private static void SetColumnWidths(ListView listView)
        {
            //if we are not bound, do not try anything
            if (VisualTreeHelper.GetChildrenCount(listView) == 0)
                return;

            // Tag is reused as a cache. Any other value stored in Tag is ignored and later
            // replaced.
            List<GridViewColumn> originalColumns = listView.Tag as List<GridViewColumn>;

            //sum the actual widths of the known-size columns
            double sumKnownColumnsWidth = 0;
            double maxKnownColumnWidth = 0;
            int numAutoStretchable = 0;

            GridView viewAsGrid = listView.View as GridView;
            if (viewAsGrid != null)
            {
                if (originalColumns == null)
                {
                    originalColumns = new List<GridViewColumn>();
                    foreach (GridViewColumn column in viewAsGrid.Columns)
                    {
                        // Only Width is copied. A detached column's ActualWidth stays 0, so later
                        // calls read the cached Width instead.
                        GridViewColumn temp = new GridViewColumn();
                        temp.Width = column.Width;
                        originalColumns.Add(temp);

                        // An Auto width is NaN, and NaN >= 0 is false, so Auto columns are counted
                        // as stretchable.
                        if (column.Width >= 0)
                        {
                            sumKnownColumnsWidth += column.ActualWidth;
                            if (column.ActualWidth > maxKnownColumnWidth)
                                maxKnownColumnWidth = column.ActualWidth;
                        }
                        else
                            ++numAutoStretchable;
                    }
                }
                else
                {
                    for (int j = originalColumns.Count; j < viewAsGrid.Columns.Count; ++j)
                    {
                        GridViewColumn temp = new GridViewColumn();
                        temp.Width = viewAsGrid.Columns[j].Width;
                        originalColumns.Add(temp);
                    }

                    foreach (GridViewColumn column in originalColumns)
                    {
                        if (column.Width > 0)
                        {
                            sumKnownColumnsWidth += column.Width;
                            if (column.Width > maxKnownColumnWidth)
                                maxKnownColumnWidth = column.Width;
                        }
                        else
                            ++numAutoStretchable;
                    }
                }

                ScrollViewer scrollBar = FindVisualChild<ScrollViewer>(listView);

                //if the scroll bar is visible consider its width
                double scrollBarWidth = 0;
                if (scrollBar != null)
                    scrollBarWidth = (scrollBar.ComputedVerticalScrollBarVisibility == Visibility.Visible) ? SystemParameters.VerticalScrollBarWidth : 0.0f;

                //associated margin around each column
                double margin = 8;

                //how much horizontal space is left over
                double horizontalSpaceLeftover = (listView.ActualWidth - scrollBarWidth - sumKnownColumnsWidth) / numAutoStretchable - margin;

                // When the space is negative the columns are left unchanged and the cache is not
                // saved.
                if (numAutoStretchable > 0 && horizontalSpaceLeftover >= 0)
                {
                    //Not to much room, just re-compute number of column and redo
                    if (horizontalSpaceLeftover < maxKnownColumnWidth)
                    {
                        //recompute the columns that can now be displayed
                        numAutoStretchable = 0;
                        sumKnownColumnsWidth = 0;
                        for (int i = 0; i < viewAsGrid.Columns.Count; ++i)
                        {
                            // Fixed columns wider than the share are shrunk to the share and join
                            // the stretch group.
                            if (horizontalSpaceLeftover < originalColumns[i].Width ||
                                double.IsNaN(originalColumns[i].Width))
                                ++numAutoStretchable;
                            else
                                sumKnownColumnsWidth += viewAsGrid.Columns[i].ActualWidth;
                        }

                        //recompute the horizontal space available
                        horizontalSpaceLeftover = (listView.ActualWidth - scrollBarWidth - sumKnownColumnsWidth) / numAutoStretchable - margin;
                    }

                    //finaly set the widths
                    for (int i = 0; i < viewAsGrid.Columns.Count; ++i)
                    {
                        //fixed width, allow it to retain its size
                        if (double.IsNaN(originalColumns[i].Width) || horizontalSpaceLeftover < originalColumns[i].Width)
                            viewAsGrid.Columns[i].Width = horizontalSpaceLeftover;
                        else
                            viewAsGrid.Columns[i].Width = originalColumns[i].Width;
                    }

                    // The cache is saved only after a successful layout pass.
                    listView.Tag = originalColumns; //this call then update the tag for next time
                }
            }
        }
    }
}
