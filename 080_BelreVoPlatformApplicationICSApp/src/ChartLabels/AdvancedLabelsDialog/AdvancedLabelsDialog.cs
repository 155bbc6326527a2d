/*
 * Code-behind for the advanced labels dialog view. It tracks the view model set as its data
 * context and disposes that view model's property library when the context is replaced or the
 * control unloads. The three property command handlers pass the command parameter on: edit
 * commands open a modal label editor built by the view model, and delete goes straight to the view
 * model. Dragging a library tree item sends its tag as text, which needs the left-button press
 * handler to record a start point before the move handler measures against it.
 */
namespace BelreVo.Platform.Application.ICS.Application.ChartLabels.AdvancedLabelsDialog
{
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;
    using System.Windows.Input;
    using System.Diagnostics.CodeAnalysis;

    using LabelEditor;
    using PropertyLibrary;
    using Dialogs;

    /// <summary>
    /// Interaction logic for AdvancedLabelsDialog.xaml
    /// </summary>
    public partial class AdvancedLabelsDialog : UserControl
    {
        #region Member Fields

        /// <summary>
        /// The last accepted data context; edit and delete handlers call into it.
        /// </summary>
        private AdvancedLabelsDialogViewModel _viewModel;
        /// <summary>
        /// Where the left button last went down; the move handler measures drag distance from it.
        /// </summary>
        private Point dragStartPoint;

        #endregion Member Fields

        #region Constructor 

        /// <summary>
        /// Constructor for the advanced labels dialog
        /// </summary>
        public AdvancedLabelsDialog()
        {
            this.InitializeComponent();
            this.Unloaded += this.OnUnload;
            this.DataContextChanged += this.OnDataContextChanged;
        }

        #endregion Constructor

        #region Member Functions 

        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs args)
        {
            // Same instance again, so there is nothing to dispose or swap.
            if (args.NewValue == _viewModel)
            {
                return;
            }

            if (_viewModel != null)
            {
                // The outgoing library is disposed even when the new value is null.
                _viewModel.PropertyLibrary.Dispose();
            }

            if (args.NewValue == null)
            {
                _viewModel = null;
            }
            else
            {
                // A non-null context of another type throws, and _viewModel keeps the old view
                // model.
                if (!(args.NewValue is AdvancedLabelsDialogViewModel newViewModel))
                {
                    throw new ArgumentException("Tried to set the advanced labels dialog data context to something other than a AdvancedLabelsDialogViewModel");
                }

                _viewModel = newViewModel;
            }
        }

        private void OnUnload(object sender, RoutedEventArgs args)
        {
            if (_viewModel != null && _viewModel.PropertyLibrary != null)
            {
                _viewModel.PropertyLibrary.Dispose();
            }
        }
        private void EditProperty(FdsChartPropertyVM toEdit, bool canRename)
        {
            // canRename is true from the edit command and false from the edit-in-chart command.
            LabelEditorViewModel labelEditorContext = _viewModel.GetLabelEditorVM(toEdit, canRename);

            var dialog = new DialogShell
            {
                DataContext = labelEditorContext,
                Owner = Parent as Window
            };

            // ShowDialog returns a nullable bool; on true the edit is applied with save set, which
            // saves the user library and logs usage.
            if (dialog.ShowDialog().Value)
            {
                _viewModel.OnLabelEditorApply(labelEditorContext, true);
            }
        }

        private void EditProperty_Handler(object sender, ExecutedRoutedEventArgs args)
        {
            FdsChartPropertyVM toEdit = args.Parameter as FdsChartPropertyVM;
            this.EditProperty(toEdit, true);
        }

        private void EditPropertyInChart_Handler(object sender, ExecutedRoutedEventArgs args)
        {
            FdsChartPropertyVM toEdit = args.Parameter as FdsChartPropertyVM;
            this.EditProperty(toEdit, false);
        }

        private void DeleteProperty_Handler(object sender, ExecutedRoutedEventArgs args)
        {
            // Delete the property from the property library
            _viewModel.HandleDeleteProperty(sender, args);
        }

        /// <summary>
        /// Walks up the visual tree, starting with current itself, and returns null when no element
        /// of type T is found.
        /// </summary>
        private static T FindAncestor<T>(DependencyObject current)
            where T : DependencyObject
        {
            do
            {
                if (current is T)
                {
                    return (T)current;
                }
                current = VisualTreeHelper.GetParent(current);
            }
            while (current != null);
            return null;
        }

        private void PropertyLibrary_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            this.dragStartPoint = e.GetPosition(null);
        }

        private void PropertyLibrary_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            Point mousePos = e.GetPosition(null);
            Vector diff = this.dragStartPoint - mousePos;

            // A drag starts only while the left button is held and the pointer has passed the
            // system threshold on either axis; with a threshold of 4, a 5-pixel horizontal move
            // qualifies.
            if ((e.LeftButton == MouseButtonState.Pressed) &&
                ((Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance) ||
                (Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance)))
            {
                TreeViewItem treeViewItem =
                    FindAncestor<TreeViewItem>((DependencyObject)e.OriginalSource);

                if (treeViewItem == null || !treeViewItem.HasHeader)
                {
                    return;
                }

                var parsedItem = treeViewItem.Header as FdsChartPropertyVM;
                if (parsedItem == null)
                {
                    // A header may be a SelfOrganizingItem instead, which the cast turns into the
                    // property; any other header aborts the drag.
                    var otherItem = treeViewItem.Header as SelfOrganizingItem<FdsChartPropertyVM>;
                    if (otherItem != null)
                    {
                        parsedItem = (FdsChartPropertyVM)otherItem;
                    }
                    else
                    {
                        return;
                    }
                }

                // The payload is the property's NameAsTag as a plain string.
                DataObject dragData = new DataObject(DataFormats.StringFormat, parsedItem.NameAsTag);

                // DoDragDrop does not return until the drop completes or is cancelled.
                DragDrop.DoDragDrop(treeViewItem, dragData, DragDropEffects.Move);
            }
        }

        #endregion // Member Functions

    }
}
