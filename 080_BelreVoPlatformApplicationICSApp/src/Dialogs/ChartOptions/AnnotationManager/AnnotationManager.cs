/*
 * Code-behind for the annotation manager control: it forwards WPF events and routed commands to
 * the AnnotationLibraryViewModel held in DataContext. Every handler returns early when that view
 * model is absent. The view model does the filtering, loading and adding of annotations. This
 * class reads selections from the AvailableAnnotations tree, the Series list and the three filter
 * combo boxes, and clears those combo boxes after a filter or OFDB action. It also moves the tree
 * selection with the SelectItem extension, after a series change or an edit.
 */
namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions.AnnotationManager
{
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Data;
    using System.Windows.Input;
    using BelreVo.Interop.MidaTia;
    using BelreVo.Platform.Application.ICS.Application.Threading;
    using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.Model;
    using log4net;

    /// <summary>
    /// Interaction logic for AnnotationManager.xaml
    /// </summary>
    public partial class AnnotationManager : UserControl
    {
        /// <summary>
        /// Re-evaluated on every access with an "as" cast, so it is null while DataContext is unset
        /// or holds any other type; each handler checks it before use.
        /// </summary>
        internal AnnotationLibraryViewModel ALVM => this.DataContext as AnnotationLibraryViewModel;

        public AnnotationManager()
        {
            InitializeComponent();
        }

        #region Initialization Methods
        private void Series_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (ALVM == null)
                return;

            // The selected item is cast directly to SeriesProxyWrapper; only when the view model
            // reports true is the tree moved to the label stored under key 0 in LabelString.
            if (Series.SelectedItem != null && ALVM.SeriesSelectionChanged((SeriesProxyWrapper)Series.SelectedItem))
                AvailableAnnotations.SelectItem(ALVM.LabelString[0]);
        }
        #endregion

        #region Available annotation event handlers
        private void AvailableAnnotations_SelectionChanged(object sender, RoutedEventArgs e)
        {
            if (ALVM == null)
                return;

            ALVM.AvailableAnnotationsSelectionChange(AvailableAnnotations.SelectedValue);
        }

        private void SelectOFDB(object sender, RoutedEventArgs e)
        {
            if (ALVM == null)
                return;

            // After the OFDB selection is applied, all three filter combo boxes are cleared (index
            // -1), so a half-built filter from before does not carry over.
            ALVM.SelectOFDB(AvailableAnnotations.SelectedValue);
            TypeFilter.SelectedIndex = -1;
            OperationTypeFilter.SelectedIndex = -1;
            ContentFilter.SelectedIndex = -1;
        }
        #endregion

        #region Logic Button events
        private void LogicButton_Click(object sender, RoutedEventArgs e)
        {
            if (ALVM == null)
                return;

            // The expression wraps the current AnnotationVM and is edited through a modal
            // DialogShell; the filter is written back from FetchStringEsc once ShowDialog returns,
            // whatever result the dialog closed with.
            var logicExpression = new LogicExpression(ALVM.AnnotationVM);
            var logicViewModel = new AnnotationLogicDialogViewModel(logicExpression);
            var window = new DialogShell()
                         {
                             DataContext = logicViewModel
                         };

            window.ShowDialog();
            ALVM.AnnotationVM.Filter = logicExpression.FetchStringEsc;
        }
        #endregion

        #region Filter events
        private void AddFilterButton_Click(object sender, RoutedEventArgs e)
        {
            if (ALVM == null)
                return;

            // Both a category and an operation are required; a message box is shown and nothing is
            // added when either is missing, while empty content is allowed.
            if (TypeFilter.SelectedValue == null)
            {
                MessageBox.Show("Must specify category to filter.", "Select filter category");
                return;
            }

            if (OperationTypeFilter.SelectedValue == null)
            {
                MessageBox.Show("Must specify operation to filter with.", "Select filter operation");
                return;
            }

            // Content items are KeyValuePair<string, object>; when the selected pair's key is
            // "FQL" its Value is passed, otherwise the combo box's typed Text is used, e.g. free
            // text typed without choosing an item.
            var filterContent = ContentFilter.SelectedItem != null && ((KeyValuePair<string,object>)ContentFilter.SelectedItem).Key.Equals("FQL")
                                    ? ((KeyValuePair<string, object>)ContentFilter.SelectedItem).Value
                                    : ContentFilter.Text;

            ALVM.AddFilter((FilterInfo)TypeFilter.SelectedValue, OperationTypeFilter.SelectedValue.ToString(), filterContent);
            // Resetting the inputs after a successful add leaves the filter row empty for the next
            // filter.
            TypeFilter.SelectedIndex = -1;
            OperationTypeFilter.SelectedIndex = -1;
            ContentFilter.SelectedIndex = -1;
        }
        #endregion

        #region MyRegion
        private void ClearAllButton_Click(object sender, RoutedEventArgs e)
        {
            if (ALVM == null)
                return;

            ALVM.ClearAllFilters();
        }
        #endregion

        #region Selected annotation events

        private void AddSelectedButton_Click(object sender, RoutedEventArgs e)
        {
            if (ALVM == null)
                return;

            ALVM.AddSelectedAnnotation();
        }

        private void RestoreDefaultsButton_Click(object sender, RoutedEventArgs e)
        {
            if (ALVM == null)
                return;

            // Make sure something is selected AND we aren't selecting a group name.
            if (AvailableAnnotations.SelectedValue != null && !(AvailableAnnotations.SelectedItem is PathToAnnotationVM))
            {
                // Handle the case where we are selecting one of the OFDB items.
                if (!AvailableAnnotations.SelectedValue.Equals("Marker OFDB") && !AvailableAnnotations.SelectedValue.Equals("Text OFDB"))
                {
                    // Reverse lookup in LabelString: the entry whose value equals the selected
                    // label supplies the key for LoadDefaultAnnotation; First throws when no entry
                    // has that label.
                    ALVM.LoadDefaultAnnotation(ALVM.LabelString.Where(a => a.Value.Equals(AvailableAnnotations.SelectedValue as string)).First().Key);
                }
                else
                {
                    // The two OFDB labels are looked up the same way but are loaded through
                    // LoadDefaultOFDBAnnotation with true as its second argument.
                    ALVM.LoadDefaultOFDBAnnotation(ALVM.LabelString.Where(a => a.Value.Equals(AvailableAnnotations.SelectedValue as string)).First().Key, true);
                }
            }
        }
        #endregion

        #region Commands
        /// <summary>
        /// Routed command whose parameter is expected to be a Filter; any other parameter reaches
        /// RemoveFilter as null through the "as" cast.
        /// </summary>
        public static readonly RoutedCommand RemoveFilterCmd = new RoutedCommand();
        private void RemoveFilter_Executed(object sender, ExecutedRoutedEventArgs args)
        {
            if (ALVM == null)
                return;

            ALVM.RemoveFilter(args.Parameter as Filter);
        }

        public static readonly RoutedCommand RemoveSelectedAnnotationCmd = new RoutedCommand();
        private void RemoveSelectedAnnotation_Executed(object sender, ExecutedRoutedEventArgs args)
        {
            if (ALVM == null)
                return;

            // The parameter is passed on after an "as" cast, so the view model receives null when
            // the command parameter is not a SelectedAnnotationViewModel.
            ALVM.RemoveSelectedAnnotation(args.Parameter as SelectedAnnotationViewModel);
        }

        public static readonly RoutedCommand EditSelectedAnnotationCmd = new RoutedCommand();
        private void EditSelectedAnnotation_Executed(object sender, ExecutedRoutedEventArgs args)
        {
            if (ALVM == null)
                return;

            var selectedAnnotationVM = args.Parameter as SelectedAnnotationViewModel;

            if (selectedAnnotationVM != null)
            {
                ALVM.EditSelectedAnnotation(selectedAnnotationVM);
                // After editing, the tree selection moves to the label stored under the
                // annotation's AnnotID key, so the available panel shows the annotation being
                // edited.
                AvailableAnnotations.SelectItem(ALVM.LabelString[selectedAnnotationVM.AnnotID]);
            }
        }

        #endregion

        #region ComboBox event handlers

        private void TypeFilter_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (ALVM == null)
                return;

            if (TypeFilter.SelectedValue != null && TypeFilter.SelectedValue.ToString() != "")
            {
                // The content box is rebound to the possible filters for the chosen category,
                // shows each item's Value, and groups the items by their Key through the default
                // collection view.
                ContentFilter.DataContext = ALVM.GetPossibleFilters((FilterInfo)TypeFilter.SelectedItem);
                ContentFilter.DisplayMemberPath = "Value";
                CollectionViewSource.GetDefaultView(ContentFilter.DataContext).GroupDescriptions.Add(new PropertyGroupDescription("Key"));
            }
        }
        #endregion

        #region Other eventhandlers
        /// <summary>
        /// Handles double click by assuming a single click has already set the selected value.
        /// Instead of adding the annotation type, add the annotation selected on the available annotations panel.
        /// </summary>
        private void AnnotationItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (ALVM == null)
                return;

            var item = sender as TreeViewItem;

            // Only leaf tree items trigger an add; double-clicking a group node, which has
            // children, does nothing here.
            if (item != null && !item.HasItems)
                ALVM.AddSelectedAnnotation();
        }
        #endregion
    }
}
