/*
 * Implements a segmented single-choice control: each ItemsSource item becomes a RadioButton in its
 * own Grid column of SegmentedControl, and a Slider element is sized and translated under the
 * selected button. SetSelection is the central path: it updates the indexes, writes SelectedItem
 * back, syncs the buttons' IsChecked, moves the slider and raises the bubbling SelectionChanged
 * event. _isUpdatingSelection is raised around these writes so that the resulting callbacks do not
 * re-enter. Slider placement stays pending in _isSliderLayoutPending until every button has a
 * measured width. Density chooses the button padding and the default font size.
 */
namespace BelreVo.Utilities.Atlas.Themes.Fusion.Components;

using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;

public partial class HorizontalSelect : UserControl
{
    private static readonly Thickness CompactPadding = new(12, 4, 12, 4);
    private static readonly Thickness StandardPadding = new(12, 6, 12, 6);
    private const double CompactFontSize = 10;
    private const double StandardFontSize = 12;
    private static readonly Thickness SliderMargin = new(0);

    /// <summary>
    /// -1 means no selection. Other values are positions in _items and match the generated buttons'
    /// Tag.
    /// </summary>
    private int _selectedIndex = -1;
    /// <summary>
    /// Snapshot of ItemsSource taken by ParseItems. It is not a live view.
    /// </summary>
    private List<object> _items = [];
    private bool _isUpdatingSelection;
    private bool _isSliderLayoutPending;
    private int _focusedIndex = -1;
    private bool _isKeyboardNavigating;
    /// <summary>
    /// One-shot record of the previously selected item, read by the next SetSelection after the
    /// list is replaced, because the old index may no longer point at the old item.
    /// </summary>
    private bool _hasReplacedItem;
    private object? _replacedItem;
    /// <summary>
    /// A unique group name per instance keeps WPF from grouping these buttons with another
    /// HorizontalSelect's buttons.
    /// </summary>
    private readonly string _radioButtonGroupName = $"HorizontalSelectGroup_{Guid.NewGuid():N}";

    public static readonly DependencyProperty ItemsSourceProperty =
        DependencyProperty.Register(nameof(ItemsSource), typeof(IEnumerable), typeof(HorizontalSelect),
            new PropertyMetadata(null, OnItemsSourceChanged));

    /// <summary>
    /// Binds two-way by default so that selections made inside the control flow back to the bound
    /// source.
    /// </summary>
    public static readonly DependencyProperty SelectedItemProperty =
        DependencyProperty.Register(nameof(SelectedItem), typeof(object), typeof(HorizontalSelect),
            new FrameworkPropertyMetadata(null,
                FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                new PropertyChangedCallback(OnSelectedItemChanged)));

    public static readonly RoutedEvent SelectionChangedEvent =
        EventManager.RegisterRoutedEvent(nameof(SelectionChanged), RoutingStrategy.Bubble,
            typeof(SelectionChangedEventHandler), typeof(HorizontalSelect));

    public static readonly DependencyProperty DensityProperty =
        DependencyProperty.Register(nameof(Density), typeof(HorizontalSelectDensity), typeof(HorizontalSelect),
            new PropertyMetadata(HorizontalSelectDensity.Standard, OnDensityChanged));

    /// <summary>
    /// Set on each generated button by UpdateFocusHighlight to mark the keyboard-focused one.
    /// </summary>
    internal static readonly DependencyProperty IsFocusHighlightedProperty =
        DependencyProperty.RegisterAttached("IsFocusHighlighted", typeof(bool), typeof(HorizontalSelect),
            new PropertyMetadata(false));

    public IEnumerable ItemsSource
    {
        get => (IEnumerable)GetValue(ItemsSourceProperty);
        set => SetValue(ItemsSourceProperty, value);
    }

    public object SelectedItem
    {
        get => GetValue(SelectedItemProperty);
        set => SetValue(SelectedItemProperty, value);
    }

    public event SelectionChangedEventHandler SelectionChanged
    {
        add => AddHandler(SelectionChangedEvent, value);
        remove => RemoveHandler(SelectionChangedEvent, value);
    }

    public HorizontalSelectDensity Density
    {
        get => (HorizontalSelectDensity)GetValue(DensityProperty);
        set => SetValue(DensityProperty, value);
    }

    public HorizontalSelect()
    {
        this.InitializeComponent();
        this.Loaded += this.HorizontalSelect_Loaded;
        this.Unloaded += this.HorizontalSelect_Unloaded;
    }

    /// <summary>
    /// A locally set FontSize wins. Otherwise the size follows Density: 12 for Standard and 10 for
    /// any other value.
    /// </summary>
    private double GetEffectiveFontSize() =>
        this.ReadLocalValue(Control.FontSizeProperty) != DependencyProperty.UnsetValue
            ? this.FontSize
            : this.Density == HorizontalSelectDensity.Standard
                ? StandardFontSize
                : CompactFontSize;

    private Thickness GetDensityPadding() =>
        this.Density == HorizontalSelectDensity.Standard ? StandardPadding : CompactPadding;

    private CornerRadius GetCornerRadius()
    {
        // Prefers the slider's measured height, then the track's height.
        double height = this.Slider?.ActualHeight is > 0 ? this.Slider.ActualHeight
                      : this.HorizontalSelectTrack?.ActualHeight > 0 ? this.HorizontalSelectTrack.ActualHeight
                      : 0;
        // The radius is half the height, rounded up. For example, height 25 gives 12.5 and then
        // 13. Before measurement the radius falls back to CompactFontSize (10).
        return height <= 0
            ? new CornerRadius(CompactFontSize)
            : new CornerRadius(Math.Ceiling(height / 2.0));
    }

    private void ApplyDensitySettings()
    {
        CornerRadius cornerRadius = this.GetCornerRadius();

        // Published as resources so XAML can use the radius both as a CornerRadius and as a plain
        // double.
        this.Resources["HorizontalSelectCornerRadius"] = cornerRadius;
        this.Resources["HorizontalSelectCornerRadiusValue"] = cornerRadius.TopLeft;

        if (this.Slider != null)
        {
            this.Slider.Margin = SliderMargin;
            this.Slider.CornerRadius = cornerRadius;
        }

        if (this.HorizontalSelectTrack != null)
        {
            this.HorizontalSelectTrack.CornerRadius = cornerRadius;
        }
    }

    private void ParseItems(IEnumerable? items)
    {
        // The old item is captured before the list is replaced, because the old index is
        // meaningless in the new list.
        object? previousItem = this.GetItemForIndex(this._selectedIndex);
        this._items = items?.Cast<object>().ToList() ?? [];

        int newIndex = this._items.Count > 0
            ? this.ResolveSelectedItemIndex(this.SelectedItem)
            : -1;

        this._replacedItem = previousItem;
        this._hasReplacedItem = true;
        // Forced so the selection is re-evaluated even when the index is unchanged. updateUI is
        // false because RegenerateControl rebuilds the buttons with the right IsChecked values
        // next.
        this.SetSelection(newIndex, updateBinding: true, updateUI: false, animate: false, force: true);
        this.RegenerateControl();
    }

    private void UpdateSlider(int index, bool animate)
    {
        // An out-of-range index, including -1, hides the slider instead of moving it.
        if (this._items == null || index < 0 || index >= this._items.Count)
        {
            this.SetNoSelectionVisualState();
            return;
        }

        this.AnimateSliderToIndex(index, animate);
    }

    private void RegenerateControl()
    {
        // An empty list leaves no buttons or columns and hides the slider.
        if (this._items == null || this._items.Count == 0)
        {
            this.ClearSegmentedControl();
            this.SetNoSelectionVisualState();
            return;
        }

        this.RegenerateRadioButtons();
        this.RequestSliderLayoutUpdate();
    }

    private void RequestSliderLayoutUpdate()
    {
        // Marks the layout as pending. If the buttons are not measured yet, UpdateSliderLayout
        // returns and the pending flag stays set for a later call.
        this._isSliderLayoutPending = true;
        this.UpdateSliderLayout();
    }

    private void UpdateSliderLayout()
    {
        if (!this._isSliderLayoutPending)
        {
            return;
        }

        if (this.SegmentedControl == null || this.Slider == null || this._items == null || this._items.Count == 0)
        {
            return;
        }

        var radioButtons = this.SegmentedControl.Children.OfType<RadioButton>().ToList();
        // Every button must have a measured width. Otherwise the slider would be placed on zero
        // sizes.
        if (!radioButtons.Any() || radioButtons.Any(button => button.ActualWidth <= 0))
        {
            return;
        }

        this.UpdateSliderForSelectedIndex();
        this._isSliderLayoutPending = false;
    }

    private void ClearSegmentedControl()
    {
        if (this.SegmentedControl == null)
        {
            return;
        }

        foreach (RadioButton rb in this.SegmentedControl.Children.OfType<RadioButton>().ToList())
        {
            // Unhooks before removal so discarded buttons keep no handler on this control.
            rb.Checked -= this.OnRadioButtonChecked;
            this.SegmentedControl.Children.Remove(rb);
        }

        this.SegmentedControl.ColumnDefinitions.Clear();
    }

    private void RegenerateRadioButtons()
    {
        if (this._items == null || this.SegmentedControl == null)
        {
            return;
        }

        this.ClearSegmentedControl();

        double fontSize = this.GetEffectiveFontSize();
        Thickness densityPadding = this.GetDensityPadding();

        for (int i = 0; i < this._items.Count; i++)
        {
            // One Auto-width column per item, so each segment is as wide as its content.
            this.SegmentedControl.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });

            // IsChecked is assigned before Checked is subscribed, so building the buttons raises
            // no selection. Focusable is false so that focus, and with it OnKeyDown, stays on the
            // control. A null item shows as an empty string.
            var rb = new RadioButton
            {
                Content = this._items[i]?.ToString() ?? "",
                GroupName = this._radioButtonGroupName,
                IsChecked = i == this._selectedIndex,
                Tag = i,
                FontSize = fontSize,
                Padding = densityPadding,
                Focusable = false
            };
            rb.Checked += this.OnRadioButtonChecked;

            Grid.SetColumn(rb, i);
            this.SegmentedControl.Children.Add(rb);
        }

        this.UpdateFocusHighlight();
    }

    private int ResolveSelectedItemIndex(object? selectedItem)
    {
        if (selectedItem == null)
        {
            return -1;
        }

        // Matches by Equals first. A string then falls back to an ordinal match on each item's
        // ToString(), so "Two" selects an item whose ToString() returns "Two".
        int index = this._items.IndexOf(selectedItem);
        if (index < 0 && selectedItem is string str)
        {
            index = this._items.FindIndex(item =>
                string.Equals(item?.ToString(), str, StringComparison.Ordinal));
        }

        return index;
    }

    private object? GetItemForIndex(int index) =>
        index >= 0 && index < this._items.Count ? this._items[index] : null;

    private void RaiseSelectionChanged(object? oldItem, object? newItem)
    {
        // SelectionChangedEventArgs receives empty lists for a null side, never a null entry.
        List<object> removedItems = oldItem == null ? [] : [oldItem];
        List<object> addedItems = newItem == null ? [] : [newItem];
        this.RaiseEvent(new SelectionChangedEventArgs(SelectionChangedEvent, removedItems, addedItems));
    }

    private void SetSelection(int index, bool updateBinding = true, bool updateUI = true,
        bool animate = true, bool force = false)
    {
        // force bypasses this short-circuit, for example when the list was replaced under the same
        // index.
        if (!force && this._selectedIndex == index)
        {
            return;
        }

        // A recorded replaced item is consumed exactly once and then cleared.
        object? oldItem = this._hasReplacedItem ? this._replacedItem : this.GetItemForIndex(this._selectedIndex);
        this._hasReplacedItem = false;
        this._replacedItem = null;
        object? newItem = this.GetItemForIndex(index);

        this._selectedIndex = index;
        // The keyboard focus follows the committed selection.
        this._focusedIndex = index;

        // Held while SelectedItem is written and IsChecked is updated, so OnSelectedItemChanged
        // and OnRadioButtonChecked return early.
        this._isUpdatingSelection = true;

        try
        {
            if (updateBinding)
            {
                this.SelectedItem = newItem;
            }

            if (updateUI)
            {
                this.UpdateRadioButtons();
            }

            this.UpdateSlider(index, animate);
        }
        finally
        {
            this._isUpdatingSelection = false;
        }

        // Uses a reference comparison of the two objects. The event is raised only after the guard
        // is cleared.
        if (oldItem != newItem)
        {
            this.RaiseSelectionChanged(oldItem, newItem);
        }
    }

    private void UpdateFocusHighlight()
    {
        if (this.SegmentedControl == null)
        {
            return;
        }

        foreach (var rb in this.SegmentedControl.Children.OfType<RadioButton>())
        {
            if (rb.Tag is int index)
            {
                // Only the focused button is highlighted, and only during keyboard navigation.
                bool showFocus = this._isKeyboardNavigating && index == this._focusedIndex;
                SetIsFocusHighlighted(rb, showFocus);
            }
        }
    }

    internal static void SetIsFocusHighlighted(DependencyObject element, bool value)
    {
        element.SetValue(IsFocusHighlightedProperty, value);
    }

    internal static bool GetIsFocusHighlighted(DependencyObject element)
    {
        return (bool)element.GetValue(IsFocusHighlightedProperty);
    }

    private void UpdateRadioButtons()
    {
        if (this.SegmentedControl == null)
        {
            return;
        }

        // Setting IsChecked to true raises Checked, and this guard makes OnRadioButtonChecked
        // ignore it.
        this._isUpdatingSelection = true;

        try
        {
            foreach (RadioButton rb in this.SegmentedControl.Children.OfType<RadioButton>())
            {
                if (rb.Tag is int index)
                {
                    rb.IsChecked = index == this._selectedIndex;
                }
            }
        }
        finally
        {
            this._isUpdatingSelection = false;
        }
    }

    private void UpdateSliderForSelectedIndex()
    {
        if (this._items == null || this._selectedIndex < 0 || this._selectedIndex >= this._items.Count)
        {
            this.SetNoSelectionVisualState();
            return;
        }

        if (this.SegmentedControl == null || this.Slider == null)
        {
            return;
        }

        // Snaps the slider into place without animation, as this runs during a layout update.
        this.AnimateSliderToIndex(this._selectedIndex, animate: false);
    }

    private void SetNoSelectionVisualState()
    {
        if (this.Slider == null)
        {
            return;
        }

        // A running animation overrides local values, so it is removed before Width and X are
        // reset.
        this.Slider.BeginAnimation(WidthProperty, null);
        this.Slider.Visibility = Visibility.Hidden;
        // A zero width makes the next AnimateSliderToIndex treat the move as a first layout and
        // snap the slider in.
        this.Slider.Width = 0;

        if (this.Slider.RenderTransform is TranslateTransform transform)
        {
            transform.BeginAnimation(TranslateTransform.XProperty, null);
            transform.X = 0;
        }
    }

    private DoubleAnimation CreateAnimation(double targetValue, bool animate)
    {
        var animation = new DoubleAnimation { To = targetValue };

        if (animate)
        {
            animation.Duration = TimeSpan.FromMilliseconds(250);
            animation.EasingFunction = new QuadraticEase { EasingMode = EasingMode.EaseInOut };
        }
        else
        {
            // A zero duration still runs as an animation, which replaces any running one and jumps
            // straight to the target.
            animation.Duration = TimeSpan.Zero;
        }

        return animation;
    }

    private void AnimateSliderToIndex(int index, bool animate = true)
    {
        if (this._items == null || this._items.Count == 0)
        {
            return;
        }

        if (this.SegmentedControl == null || this.Slider == null)
        {
            return;
        }

        // Installs a TranslateTransform when the slider has a different transform or none, because
        // the X position is animated on it.
        if (this.Slider.RenderTransform is not TranslateTransform transform)
        {
            transform = new TranslateTransform();
            this.Slider.RenderTransform = transform;
        }

        Thickness sliderMargin = this.Slider.Margin;

        RadioButton? targetRadioButton = this.SegmentedControl.Children
            .OfType<RadioButton>()
            .FirstOrDefault(rb => rb.Tag is int i && i == index);

        // Returns while the target button is unmeasured. A later layout call retries.
        if (targetRadioButton == null || targetRadioButton.ActualWidth <= 0)
        {
            return;
        }

        // The X position is the button's left edge relative to the panel. The width is the
        // button's width minus the slider margins, which SliderMargin sets to 0.
        Point panelOffset = targetRadioButton.TranslatePoint(new Point(0, 0), this.SegmentedControl);
        double targetX = panelOffset.X;
        double targetWidth = targetRadioButton.ActualWidth - sliderMargin.Left - sliderMargin.Right;

        if (targetWidth <= 0)
        {
            return;
        }

        // On the first layout pass Slider.Width has no usable value yet, so the first
        // valid width is snapped in without animation so the slider is correctly sized
        // from the moment it becomes visible.
        double currentWidth = this.Slider.Width;
        bool isFirstLayout = double.IsNaN(currentWidth) || double.IsInfinity(currentWidth) || currentWidth <= 0;

        if (isFirstLayout)
        {
            this.Slider.Width = targetWidth;
            transform.X = targetX + sliderMargin.Left;
            this.Slider.Visibility = Visibility.Visible;
        }
        else
        {
            this.Slider.Visibility = Visibility.Visible;
            // Later moves animate Width and X from their current values, which may still be
            // mid-animation.
            this.Slider.BeginAnimation(WidthProperty, this.CreateAnimation(targetWidth, animate));
            transform.BeginAnimation(TranslateTransform.XProperty, this.CreateAnimation(targetX + sliderMargin.Left, animate));
        }
    }
}
