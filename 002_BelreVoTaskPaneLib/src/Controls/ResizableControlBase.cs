using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.TaskPane.Lib.Controls
{
    public class ResizableControlBase : UserControl
    {
        /// <summary>
        /// A static list shared by every instance. It holds the main scroll viewers of loaded
        /// controls only, which are the ones ScrollToTop reaches.
        /// </summary>
        private static readonly List<ScrollViewer> AllScrollViewers = new List<ScrollViewer>();
        private ScrollViewer _mainScrollViewer;

        public ResizableControlBase()
        {
            this.Loaded += this.OnLoaded;
            this.Unloaded += this.OnUnloaded;
        }

        public static void ScrollToTop()
        {
            foreach (ScrollViewer scrollViewer in ResizableControlBase.AllScrollViewers)
            {
                scrollViewer.ScrollToTop();
            }
        }

        /// <summary>
        /// Setter only. It drops the previous viewer from the shared list and adds the new one only
        /// if the control is already loaded; otherwise OnLoaded adds it.
        /// </summary>
        protected ScrollViewer MainScrollViewer
        {
            set
            {
                ResizableControlBase.AllScrollViewers.Remove(_mainScrollViewer);
                _mainScrollViewer = value;
                if (value != null && this.IsLoaded == true) { ResizableControlBase.AllScrollViewers.Add(value); }
            }
        }

        protected void OnIsKeyboardFocusWithinChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            try
            {
                // Reacts only when keyboard focus leaves the tree. Every item must be a
                // TreeViewViewModelBase; any other item throws and is logged.
                if ((bool)e.NewValue == true) { return; }
                TreeView treeView = sender as TreeView;
                if (treeView == null) { return; }
                // Deselect all equities when the user navigates to other tree views
                foreach (object item in treeView.Items)
                {
                    TreeViewViewModelBase viewModelItem = (TreeViewViewModelBase)item;
                    viewModelItem.SelectOrDeselectAll(false);
                }
            }
            catch (Exception ex) { TPLogger.Error(ex); }
        }

        /// <summary>
        /// Marking the preview handled stops the inner control from scrolling. A new MouseWheel
        /// event is then raised on the logical parent so an outer scroll viewer scrolls instead.
        /// With no parent, the wheel input is dropped.
        /// </summary>
        protected void OnPreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            try
            {
                if (e.Handled == true) { return; }

                //  Stop the preview MouseWheelEvent and create a new MouseWheelEvent and push it up 
                // to the parent
                e.Handled = true;

                MouseWheelEventArgs eventArgs = new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta);
                eventArgs.RoutedEvent = MouseWheelEvent;
                eventArgs.Source = sender;
                UIElement parent = ((Control)sender).Parent as UIElement;
                if (parent != null) { parent.RaiseEvent(eventArgs); }
            }
            catch (Exception ex) { TPLogger.Error(ex); }
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Special hack to add main scroll viewers: This is because .NET 3.5 base class does not support events
            // essential for proper maintenance of lifecycle of the list of main scroll viewers.
            if (_mainScrollViewer != null && !ResizableControlBase.AllScrollViewers.Contains(_mainScrollViewer))
            {
                ResizableControlBase.AllScrollViewers.Add(_mainScrollViewer);
            }
        }

        private void OnUnloaded(object sender, RoutedEventArgs e)
        {
            // Special hack to remove main scroll viewers: This is because .NET 3.5 base class does not support events
            // essential for proper maintenance of lifecycle of the list of main scroll viewers.
            if (_mainScrollViewer != null) { ResizableControlBase.AllScrollViewers.Remove(_mainScrollViewer); }
        }
    }
}
