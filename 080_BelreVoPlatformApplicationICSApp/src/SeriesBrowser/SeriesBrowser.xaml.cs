/*
 * Code-behind for a WPF control where the user picks a series either from a menu tree or from a
 * search box with a popup list of results, and passes each choice to its view model. The view
 * model is taken from the DataContext and cached. Tree selection and clicks set SelectedSeries,
 * and Enter or a click then asks the view model to raise its selected event. Keyboard handlers
 * move focus between the search box and the result list, so arrow keys walk the list and other
 * keys return to typing.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.SeriesBrowser
{
    /// <summary>
    /// Interaction logic for SeriesBrowser.xaml
    /// </summary>
    public partial class SeriesBrowser
    {
        private SeriesBrowserViewModel _viewModel;

        public SeriesBrowser()
        {
            InitializeComponent();
            DataContextChanged += OnDataContextChanged;
        }

        /// <summary>
        /// Caches the new DataContext as the view model. Null clears the cache so later handlers do
        /// nothing, and any other type throws.
        /// </summary>
        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs args)
        {
            if(args.NewValue == null)
            {
                _viewModel = null;
                return;
            }
            var model = args.NewValue as SeriesBrowserViewModel;
            if(model == null)
                throw new ArgumentException(
                        "Tried to set the SeriesBrowser's data context to something other than a series browser view model");
            _viewModel = model;
        }

        /// <summary>
        /// Goes through the cached view model, so a selection is only announced once a view model
        /// is attached.
        /// </summary>
        private void OnSeriesSelected()
        {
            if(_viewModel != null)
                _viewModel.RaiseSeriesSelected();
        }

        /// <summary>
        /// Only SeriesItem nodes change the selection; selecting a submenu node leaves
        /// SelectedSeries as it was.
        /// </summary>
        private void SeriesMenuTree_SelectionChanged(object sender, RoutedPropertyChangedEventArgs<object> args)
        {
            var selection = args.NewValue as SeriesItem;
            if(selection != null && _viewModel != null)
                _viewModel.SelectedSeries = selection;
        }

        private void SeriesMenuTree_Keydown(object sender, KeyEventArgs args)
        {
            if(args.Key == Key.Enter)
                OnSeriesSelected();
        }

        /// <summary>
        /// Handled in the preview phase, before the list processes the key itself.
        /// </summary>
        private void SearchResults_PreviewKeyDown(object sender, KeyEventArgs args)
        {
            switch(args.Key)
            {
            case Key.Up:
                // Up on the first result leaves the list: focus goes back to the search box and no
                // result stays selected.
                if(SearchResultsList.SelectedIndex == 0)
                {
                    SearchBox.Focus();
                    SearchResultsList.SelectedItem = null;
                }
                break;
            case Key.Down:
                // Down on the last result wraps around; with 3 results, Down at index 2 selects
                // index 0.
                if(SearchResultsList.SelectedIndex == SearchResultsList.Items.Count - 1)
                    SearchResultsList.SelectedIndex = 0;
                break;
            case Key.Enter:
                OnSeriesSelected();
                break;
            // Any other key, such as a letter, returns focus to the search box so the user keeps
            // typing the query.
            default:
                SearchBox.Focus();
                SearchResultsList.SelectedItem = null;
                break;
            }
        }

        private void SearchBox_PreviewKeyDown(object sender, KeyEventArgs args)
        {
            if(args.Key == Key.Down)
                SearchResultsList.Focus();
        }

        private void SearchBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // The first text change opens the popup, then focus is put back on the search box so
            // typing continues.
            if(!SearchResultsPopup.IsOpen)
            {
                SearchResultsPopup.IsOpen = true;
                SearchBox.Focus();
            }
        }

        private void SeriesItem_PreviewClick(object sender, RoutedEventArgs e)
        {
            var box = sender as FrameworkElement;
            if (box != null)
            {
                var series = box.DataContext as SeriesItem;
                if(series != null)
                {
                    // Sets the selection before raising the event, so handlers of SeriesSelected
                    // read the clicked series.
                    _viewModel.SelectedSeries = series;
                    OnSeriesSelected();
                }
            }
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if(Visibility == Visibility.Visible)
            {
                // The focus call is queued on the dispatcher instead of running inside the
                // visibility change handler.
                Dispatcher.BeginInvoke((Action)delegate
                {
                    SearchBox.Focus();
                });
            }
        }
    }
}
