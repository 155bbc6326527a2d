/*
 * A search box with a results popup beneath it. The host supplies results, a view, a search
 * provider and placeholder text through dependency properties, and it reads the typed text back
 * through SearchText, which the TextChanged handler and OnSearchTextChanged keep in step with the
 * inner TextBox in both directions. Up and Down move the list selection, while Return or a click
 * on a result commits it by running the view model's SelectResultCommand. The popup is placed by
 * PositionPopup, re-placed whenever the owning window moves or resizes, and hidden through
 * HidePopupCommand when keyboard focus leaves both the control and the popup.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using EvtaTra.Utilities;

namespace BrataRex.TypeaheadSearch
{
    /// <summary>
    /// Interaction logic for TypeaheadSearch.xaml
    /// </summary>
    public partial class TypeaheadSearch : UserControl, INotifyPropertyChanged
    {
        public static readonly DependencyProperty ViewModeProperty =
            DependencyProperty.Register("ViewMode", typeof (ViewBase), typeof (TypeaheadSearch),
                new PropertyMetadata(OnViewModeChanged));

        public ViewBase ViewMode
        {
            get => (ViewBase) GetValue(ViewModeProperty);
            set => SetValue(ViewModeProperty, value);
        }

        /// <summary>
        /// Forwards the host's view straight to the results ListView; a value that is not a
        /// ViewBase becomes null.
        /// </summary>
        static void OnViewModeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var self = d as TypeaheadSearch;
            if (self != null)
            {
                self.ResultsListView.View = e.NewValue as ViewBase;
            }
        }

        public static readonly DependencyProperty SearchProviderProperty =
            DependencyProperty.Register("SearchProvider", typeof(ISearchResultsProvider), typeof(TypeaheadSearch),
                new PropertyMetadata(OnSearchProviderChanged));

        public ISearchResultsProvider SearchProvider
        {
            get => (ISearchResultsProvider)GetValue(SearchProviderProperty);
            set => SetValue(SearchProviderProperty, value);
        }

        static void OnSearchProviderChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var self = d as TypeaheadSearch;
            if (self != null)
            {
                // Passes the provider on to the view model, so ViewModel must already be set when
                // the host assigns SearchProvider.
                self.ViewModel.SearchProvider = e.NewValue as ISearchResultsProvider;
            }
        }

        public static readonly DependencyProperty PlaceholderTextProperty =
            DependencyProperty.Register("PlaceholderText", typeof(string), typeof(TypeaheadSearch),
                new PropertyMetadata(string.Empty, (d, e) => ((TypeaheadSearch)d).ShowPlaceholder()));

        /// <summary>
        /// Shown, greyed, in the search box while it is empty.
        /// </summary>
        public string PlaceholderText
        {
            get => (string)GetValue(PlaceholderTextProperty);
            set => SetValue(PlaceholderTextProperty, value);
        }

        /// <summary>
        /// Sets the ListView's ItemsSource directly in the callback instead of binding it.
        /// </summary>
        public static readonly DependencyProperty SearchResultsProperty =
            DependencyProperty.Register("SearchResults", typeof(System.Collections.IEnumerable), typeof(TypeaheadSearch),
                new PropertyMetadata(null, (d, e) => ((TypeaheadSearch)d).ResultsListView.ItemsSource = e.NewValue as System.Collections.IEnumerable));

        /// <summary>
        /// The results the host found, listed under the search box.
        /// </summary>
        public System.Collections.IEnumerable SearchResults
        {
            get => (System.Collections.IEnumerable)GetValue(SearchResultsProperty);
            set => SetValue(SearchResultsProperty, value);
        }

        public static readonly DependencyProperty SearchTextProperty =
            DependencyProperty.Register("SearchText", typeof(string), typeof(TypeaheadSearch),
                new FrameworkPropertyMetadata(string.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSearchTextChanged));

        /// <summary>
        /// The text in the search box, both ways.
        /// </summary>
        public string SearchText
        {
            get => (string)GetValue(SearchTextProperty);
            set => SetValue(SearchTextProperty, value);
        }

        /// <summary>
        /// Pushes host-side changes into the TextBox, with null becoming an empty string.
        /// </summary>
        static void OnSearchTextChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var self = (TypeaheadSearch)d;
            var text = e.NewValue as string ?? string.Empty;
            // The inequality check breaks the loop in which the TextBox update raises TextChanged,
            // which writes SearchText back and calls this method again.
            if (self.SearchTextBox.Text != text)
            {
                self.SearchTextBox.Text = text;
            }
        }

        void SearchTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // SetCurrentValue updates the value without replacing a binding the host has on
            // SearchText.
            SetCurrentValue(SearchTextProperty, SearchTextBox.Text);
            ShowPlaceholder();
        }

        void ShowPlaceholder()
        {
            // While the box is empty and placeholder text exists, a left-aligned, unstretched gray
            // TextBlock is painted as the background; otherwise the background is cleared to null.
            SearchTextBox.Background = string.IsNullOrEmpty(SearchTextBox.Text) && !string.IsNullOrEmpty(PlaceholderText)
                ? new System.Windows.Media.VisualBrush(new TextBlock { Text = PlaceholderText, Foreground = System.Windows.Media.Brushes.Gray })
                {
                    Stretch = System.Windows.Media.Stretch.None,
                    AlignmentX = System.Windows.Media.AlignmentX.Left
                }
                : null;
        }

        public TypeaheadSearch()
        {
            InitializeComponent();
            // ViewModel is null unless the DataContext set during InitializeComponent is a
            // TypeaheadSearchViewModel; later handlers call its commands without checking for
            // null.
            ViewModel = DataContext as TypeaheadSearchViewModel;
            AttachEventHandlers();
        }

        public TypeaheadSearchViewModel ViewModel { get; set; }

        void TypeaheadSearch_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // Focus moving into the popup, for example onto the results list, keeps the popup
            // open.
            if (!ResultsPopupWindow.IsKeyboardFocusWithin)
            {
                ViewModel.HidePopupCommand.Execute(null);
            }
        }

        void TypeaheadSearch_GotFocus(object sender, RoutedEventArgs e)
        {
            // Sends focus that lands on the control itself on to the inner text box.
            SearchTextBox.Focus();
        }

        void AttachEventHandlers()
        {
            // The popup calls PositionPopup for its candidate positions.
            ResultsPopupWindow.CustomPopupPlacementCallback = PositionPopup;

            Loaded += TypeaheadSearch_OnLoaded;
            SearchTextBox.PreviewKeyDown += SearchTextBox_OnPreviewKeyDown;
            SearchTextBox.TextChanged += SearchTextBox_TextChanged;

            GotFocus += TypeaheadSearch_GotFocus;
            LostKeyboardFocus += TypeaheadSearch_LostKeyboardFocus;
        }

        void TypeaheadSearch_OnLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                var window = Window.GetWindow(ResultsPopupWindow);
                if (window != null)
                {
                    // A WPF Popup does not follow its window, so nudging HorizontalOffset by one
                    // and restoring it forces the popup to recompute its position.
                    window.LocationChanged += (sender2, args) =>
                    {
                        double offset = ResultsPopupWindow.HorizontalOffset;
                        ResultsPopupWindow.HorizontalOffset = offset + 1;
                        ResultsPopupWindow.HorizontalOffset = offset;
                    };

                    window.SizeChanged += (sender3, e2) =>
                    {
                        double offset = ResultsPopupWindow.HorizontalOffset;
                        ResultsPopupWindow.HorizontalOffset = offset + 1;
                        ResultsPopupWindow.HorizontalOffset = offset;
                    };
                }
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        protected virtual void SearchTextBox_OnPreviewKeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Up)
                {
                    // Up stops at the first item and never moves the selection to -1.
                    if (ResultsListView.SelectedIndex > 0)
                    {
                        ResultsListView.SelectedIndex--;
                    }
                }
                else if (e.Key == Key.Down)
                {
                    ResultsListView.SelectedIndex++;
                }

                if (e.Key == Key.Return)
                {
                    // Return commits even when no item is highlighted, because CommitSelection
                    // then falls back to the first result.
                    CommitSelection();
                    // Marking the key handled keeps Return from reaching the text box and later
                    // handlers.
                    e.Handled = true;
                }
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
        public CustomPopupPlacement[] PositionPopup(Size popupSize, Size targetSize, Point offset)
        {
            // The first two candidates put the popup directly below the text box, offset by the
            // box's height, and the last two put it above by the popup's own height; the axis says
            // which direction WPF may shift the popup to keep it on screen.
            var first = new CustomPopupPlacement(new Point(0, SearchTextBox.ActualHeight), PopupPrimaryAxis.Vertical);
            var second = new CustomPopupPlacement(new Point(0, SearchTextBox.ActualHeight), PopupPrimaryAxis.Horizontal);
            var third = new CustomPopupPlacement(new Point(0, -popupSize.Height), PopupPrimaryAxis.Vertical);
            var fourth = new CustomPopupPlacement(new Point(0, -popupSize.Height), PopupPrimaryAxis.Horizontal);

            // Returns in order of preference (first, second, third, fourth)
            return new[] { first, second, third, fourth };
        }

        void CommitSelection()
        {
            // With nothing selected, the first result is taken; with an empty list, the command
            // runs with a null item.
            if (ResultsListView.SelectedIndex == -1 && ResultsListView.Items.Count > 0)
            {
                ResultsListView.SelectedIndex = 0;
            }

            var item = ResultsListView.SelectedItem;
            ViewModel.SelectResultCommand.Execute(item);
        }


        private void ListViewItem_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // The Preview event selects the clicked row and commits before the ListView
                // handles the click itself.
                var item = sender as ListViewItem;
                if (item != null)
                {
                    item.IsSelected = true;
                    CommitSelection();
                }
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }
    }
}
