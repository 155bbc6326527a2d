using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// A GridSplitter that supports Collapse and Expand
    /// </summary>
    [TemplatePart(Name = "PART_ToggleButton", Type = typeof(ToggleButton))]
    public class CollapsibleGridSplitter : GridSplitter
    {
        /// <summary>
        /// Saved when collapsing so expanding can restore the exact GridLength, including Auto or
        /// star values.
        /// </summary>
        private GridLength resizeableElementExpandedSize;
        private GridLength otherElementExpandedSize;
        private GridResizeDirection effectiveDirection;
        /// <summary>
        /// Index into the parent grid's definitions; only set when CollapsibleAreaDirection matches
        /// the effective direction, otherwise it stays 0.
        /// </summary>
        private int columnOrRowNumberToResize;
        private int otherColumnOrRowNumber;
        private ToggleButton toggleButton;
        /// <summary>
        /// Set when a drag out of the collapsed state expands it, so ExpandRowOrColumn keeps the
        /// dragged sizes instead of restoring the saved ones.
        /// </summary>
        private bool isUserResizing;

        /// <summary>
        /// Identifies the IsCollapsed dependency property. 
        /// </summary>
        public static readonly DependencyProperty IsCollapsedProperty =
            DependencyProperty.Register("IsCollapsed", typeof(bool), typeof(CollapsibleGridSplitter),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnIsCollapsedChanged));


        /// <summary>
        /// Gets or sets a value that indicates whether the CollapsibleGridSplitter is collapsed.
        /// </summary>
        /// <value>
        /// <c>true</c> if the CollapsibleGridSplitter is collapsed; otherwise, <c>false</c>.
        /// </value>
        public bool IsCollapsed
        {
            get { return (bool)GetValue(IsCollapsedProperty); }
            set { SetValue(IsCollapsedProperty, value); }
        }

        /// <summary>
        /// Identifies the CollapsibleAreaDirection dependency property.
        /// </summary>
        public static readonly DependencyProperty CollapsibleAreaDirectionProperty =
            DependencyProperty.Register("CollapsibleAreaDirection", typeof(ExpandDirection?), typeof(CollapsibleGridSplitter));

        /// <summary>
        /// Gets or sets the <see cref="ExpandDirection"/> that indicates the column/row that this splitter controls.
        /// </summary>
        /// <value>
        /// One of ExpandDirection.Down, ExpandDirection.Left, ExpandDirection.Right, or ExpandDirection.Up.
        /// </value>
        public ExpandDirection? CollapsibleAreaDirection
        {
            get { return (ExpandDirection?)GetValue(CollapsibleAreaDirectionProperty); }
            set { SetValue(CollapsibleAreaDirectionProperty, value); }
        }

        /// <summary>
        /// Identifies the Mode dependency property key.
        /// </summary>
        private static readonly DependencyPropertyKey ModePropertyKey =
            DependencyProperty.RegisterReadOnly("Mode", typeof(GridResizeDirection), typeof(CollapsibleGridSplitter), new PropertyMetadata(GridResizeDirection.Auto));

        /// <summary>
        /// Identifies the AssociatedSizeInternal dependency property.
        /// </summary>
        private static readonly DependencyProperty AssociatedSizeInternalProperty =
            DependencyProperty.Register("AssociatedSizeInternal", typeof(GridLength), typeof(CollapsibleGridSplitter),
            new FrameworkPropertyMetadata(new GridLength(), OnAssociatedSizeInternalChanged));

        private static void OnAssociatedSizeInternalChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            var splitter = sender as CollapsibleGridSplitter;
            if (splitter == null)
            {
                return;
            }

            // Fires whenever the bound Width or Height of the resizeable definition changes,
            // whether from dragging or from collapse and expand.
            var newValue = (GridLength)e.NewValue;
            var oldValue = (GridLength)e.OldValue;
            // Dragging the resizeable element to zero counts as collapsing, which keeps
            // IsCollapsed in step with the layout.
            if (!splitter.IsCollapsed && newValue.Value == 0)
            {
                splitter.SetCurrentValue(IsCollapsedProperty, true);
            }

            // A size that grows while collapsed means the user dragged it open; the flag stops the
            // saved sizes from overwriting that drag.
            if (splitter.IsCollapsed && newValue.Value > oldValue.Value)
            {
                splitter.isUserResizing = true;
                // SetCurrentValue keeps any two-way binding on IsCollapsed intact, where SetValue
                // would replace it.
                splitter.SetCurrentValue(IsCollapsedProperty, false);
            }
        }

        /// <summary>
        /// Identifies the Mode dependency property.
        /// </summary>
        public static readonly DependencyProperty ModeProperty = ModePropertyKey.DependencyProperty;

        /// <summary>
        /// Gets the mode that define how the <see cref="CollapsibleGridSplitter"/> controls a <see cref="Grid"/>'s rows or columns.
        /// </summary>        
        public GridResizeDirection Mode
        {
            get { return (GridResizeDirection)GetValue(ModeProperty); }
        }

        /// <summary>
        /// RoutedEvent that is raised when the Collapsible Grid Splitter is collapsed.
        /// </summary>
        public static readonly RoutedEvent CollapsedEvent =
            EventManager.RegisterRoutedEvent("Collapsed", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(CollapsibleGridSplitter));

        /// <summary>
        /// RoutedEvent that is raised when the Collapsible Grid Splitter is expanded.
        /// </summary>
        public static readonly RoutedEvent ExpandedEvent =
            EventManager.RegisterRoutedEvent("Expanded", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(CollapsibleGridSplitter));

        /// <summary>
        /// Occurs when the Collapsible Grid Splitter is expanded.
        /// </summary>
        public event RoutedEventHandler Expanded
        {
            add { AddHandler(ExpandedEvent, value); }
            remove { RemoveHandler(ExpandedEvent, value); }
        }

        /// <summary>
        /// Occurs when the Collapsible Grid Splitter collapsed.
        /// </summary>
        public event RoutedEventHandler Collapsed
        {
            add { AddHandler(CollapsedEvent, value); }
            remove { RemoveHandler(CollapsedEvent, value); }
        }

        static CollapsibleGridSplitter()
        {
            // Its default style (Themes/Generic.xaml) holds PART_ToggleButton.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(CollapsibleGridSplitter), new FrameworkPropertyMetadata(typeof(CollapsibleGridSplitter)));
        }

        /// <summary>
        /// Initializes a new instance of a <see cref="CollapsibleGridSplitter"/>.
        /// </summary>
        public CollapsibleGridSplitter()
        {
            // Direction and grid indices depend on layout and the parent grid, so they are
            // resolved on Loaded rather than in the constructor.
            Loaded += OnCollapsibleGridSplitterLoaded;
            isUserResizing = false;
        }

        /// <summary>
        /// Handles the <see cref="CollapsibleGridSplitter.Loaded"/> event.
        /// </summary>
        /// <param name="sender">The <see cref="CollapsibleGridSplitter"/>.</param>
        /// <param name="e">The event data.</param>
        private void OnCollapsibleGridSplitterLoaded(object sender, RoutedEventArgs e)
        {
            // Mode stays Auto unless the effective direction resolves to Columns or Rows.
            // Before the first Loaded a change to IsCollapsed was ignored, so it is applied below.
            var isFirstLoad = Mode == GridResizeDirection.Auto;
            effectiveDirection = GetEffectiveResizeDirection();
            switch (effectiveDirection)
            {
                case GridResizeDirection.Columns:
                    SetValue(ModePropertyKey, GridResizeDirection.Columns);
                    break;
                case GridResizeDirection.Rows:
                    SetValue(ModePropertyKey, GridResizeDirection.Rows);
                    break;
            }

            // With a mismatched direction pair the toggle does nothing, so it is hidden; a
            // template applied after Loaded keeps its button visible.
            if (!IsCorrectCollapseDirection() && toggleButton != null)
            {
                toggleButton.Visibility = Visibility.Collapsed;
            }

            //based on the ExpandDirection set the column/row numbers, for example if we have 
            //column 1 that is auto width and we want the splitter to collapse column 1, if our
            //width is 0 we will not be able to turn back into auto mode
            //(width: 0 vs. width: auto)so we can't drag the splitter to expand the content
            //instead we just collapse column 2 to flip the auto value of column 1 for us.
            var row = Grid.GetRow(this);
            var column = Grid.GetColumn(this);
            if (effectiveDirection == GridResizeDirection.Columns)
            {
                if (CollapsibleAreaDirection != null)
                {
                    var value = CollapsibleAreaDirection.GetValueOrDefault();
                    switch (value)
                    {
                        case ExpandDirection.Left:
                            // Left collapses the column before the splitter: splitter in column 2
                            // resizes column 1 and gives column 3 the freed space.
                            SetColumnOrRowNumbers(column + 1, column - 1);
                            break;
                        case ExpandDirection.Right:
                            SetColumnOrRowNumbers(column - 1, column + 1);
                            break;
                    }
                }

                if (isFirstLoad && IsCollapsed && IsCorrectCollapseDirection())
                {
                    OnCollapsed();
                }

                // OneWay binding feeds size changes into AssociatedSizeInternal so drags can drive
                // IsCollapsed; Loaded can fire more than once and replaces the binding each time.
                CreateBinding("Width", CollapsibleGridSplitter.AssociatedSizeInternalProperty, GetResizeableRowOrColumn() as ColumnDefinition);
                return;
            }

            if (effectiveDirection == GridResizeDirection.Rows)
            {
                if (CollapsibleAreaDirection != null)
                {
                    var value = CollapsibleAreaDirection.GetValueOrDefault();
                    switch (value)
                    {
                        case ExpandDirection.Up:
                            SetColumnOrRowNumbers(row + 1, row - 1);
                            break;
                        case ExpandDirection.Down:
                            SetColumnOrRowNumbers(row - 1, row + 1);
                            break;
                    }
                }

                if (isFirstLoad && IsCollapsed && IsCorrectCollapseDirection())
                {
                    OnCollapsed();
                }

                CreateBinding("Height", CollapsibleGridSplitter.AssociatedSizeInternalProperty, GetResizeableRowOrColumn() as RowDefinition);
            }
        }

        private void SetColumnOrRowNumbers(int other, int resizeable)
        {
            otherColumnOrRowNumber = other;
            columnOrRowNumberToResize = resizeable;
        }

        private void CreateBinding<T>(string propertyName, DependencyProperty bindingProperty, T source) where T : DependencyObject
        {
            var newBind = new System.Windows.Data.Binding(propertyName) { Source = source, Mode = System.Windows.Data.BindingMode.OneWay };
            SetBinding(bindingProperty, newBind);
        }

        private GridResizeDirection GetEffectiveResizeDirection()
        {
            var resizeDirection = ResizeDirection;
            if (resizeDirection == GridResizeDirection.Auto)
            {
                // A splitter not stretched horizontally is a vertical bar, so it resizes columns;
                // the same rule is applied to rows below.
                if (HorizontalAlignment != HorizontalAlignment.Stretch)
                {
                    resizeDirection = GridResizeDirection.Columns;
                }
                else
                {
                    if (VerticalAlignment != VerticalAlignment.Stretch)
                    {
                        resizeDirection = GridResizeDirection.Rows;
                    }
                    else
                    {
                        // When stretched both ways, the thinner side decides: 5 wide by 300 high
                        // resizes columns.
                        resizeDirection = ActualWidth <= ActualHeight
                                              ? GridResizeDirection.Columns
                                              : GridResizeDirection.Rows;
                    }
                }
            }
            return resizeDirection;
        }

        private DefinitionBase GetResizeableRowOrColumn()
        {
            // Returns null outside a Grid; indices at -1 or past the definition count throw
            // ArgumentOutOfRangeException.
            var grid = Parent as Grid;
            if (grid != null)
            {
                if (effectiveDirection == GridResizeDirection.Rows)
                {
                    return grid.RowDefinitions[columnOrRowNumberToResize];
                }

                return grid.ColumnDefinitions[columnOrRowNumberToResize];
            }

            return null;
        }

        private DefinitionBase GetOtherRowOrColumn()
        {
            var grid = Parent as Grid;
            if (grid != null)
            {
                if (effectiveDirection == GridResizeDirection.Rows)
                {
                    return grid.RowDefinitions[otherColumnOrRowNumber];
                }

                return grid.ColumnDefinitions[otherColumnOrRowNumber];
            }

            return null;
        }

        private void CollapseRowOrColumn<T>(Func<T, GridLength> getElementExpandedSize, Action<T, GridLength> setElementSize) where T : DefinitionBase
        {
            var resizeableElement = (T)GetResizeableRowOrColumn();
            var otherElement = (T)GetOtherRowOrColumn();

            var currentSize = getElementExpandedSize.Invoke(resizeableElement);
            if (currentSize.Value != 0)
            {
                resizeableElementExpandedSize = currentSize;
            }
            otherElementExpandedSize = getElementExpandedSize.Invoke(otherElement);

            // The other element must be a nonzero star size to take the freed space; Auto or pixel
            // sizes are replaced by 1*.
            if (!otherElementExpandedSize.IsStar || (otherElementExpandedSize.IsStar && otherElementExpandedSize.Value == 0))
            {
                setElementSize.Invoke(otherElement, new GridLength(1, GridUnitType.Star));
            }
            // 0* instead of pixel 0 lets the element grow back when the splitter is dragged.
            setElementSize.Invoke(resizeableElement, new GridLength(0, GridUnitType.Star));
        }

        private void ExpandRowOrColumn<T>(Action<T, GridLength> setElementSize) where T : DefinitionBase
        {
            var resizeableElement = (T)GetResizeableRowOrColumn();
            var otherElement = (T)GetOtherRowOrColumn();

            // After a user drag the current sizes are kept; saved sizes are only restored for
            // toggle or property driven expansion.
            if (!isUserResizing)
            {
                setElementSize.Invoke(resizeableElement, resizeableElementExpandedSize);
                setElementSize.Invoke(otherElement, otherElementExpandedSize);
            }

            // Cleared on every expansion so the next toggle restores the saved sizes again.
            isUserResizing = false;
        }

        /// <summary>
        /// Indicates whether the CollapsibleGridSplitter received the correct combination of ExpandDirection and ResizeDirection. If not then Collapse/Expand icons will not be visible and thus unusable.
        /// </summary>
        /// <returns>
        ///   <c>true</c> if the combination is correct; otherwise, <c>false</c>.
        /// </returns>
        private bool IsCorrectCollapseDirection()
        {
            // Mode is Auto until Loaded has run, so any change to IsCollapsed before that is
            // applied when Loaded runs.
            if (Mode != GridResizeDirection.Auto && CollapsibleAreaDirection != null)
            {
                if ((Mode == GridResizeDirection.Columns && (CollapsibleAreaDirection == ExpandDirection.Left || CollapsibleAreaDirection == ExpandDirection.Right)) ||
                     (Mode == GridResizeDirection.Rows && (CollapsibleAreaDirection == ExpandDirection.Up || CollapsibleAreaDirection == ExpandDirection.Down)))
                {
                    return true;
                }
            }

            return false;
        }

        private void OnExpanded()
        {
            switch (effectiveDirection)
            {
                case GridResizeDirection.Columns:
                    ExpandRowOrColumn<ColumnDefinition>((column, size) => column.Width = size);
                    break;
                case GridResizeDirection.Rows:
                    ExpandRowOrColumn<RowDefinition>((row, size) => row.Height = size);
                    break;
            }

            RaiseEvent(new RoutedEventArgs(ExpandedEvent, this));
        }

        private void OnCollapsed()
        {
            switch (effectiveDirection)
            {
                case GridResizeDirection.Columns:
                    CollapseRowOrColumn((ColumnDefinition column) => column.Width, (column, size) => column.Width = size);
                    break;
                case GridResizeDirection.Rows:
                    CollapseRowOrColumn((RowDefinition row) => row.Height, (row, size) => row.Height = size);
                    break;
            }

            RaiseEvent(new RoutedEventArgs(CollapsedEvent, this));
        }

        private static void OnIsCollapsedChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            var splitter = sender as CollapsibleGridSplitter;
            if (splitter != null)
            {
                // Nothing happens for a mismatched direction pair, and Collapsed or Expanded is
                // not raised either.
                if ((bool)e.NewValue && splitter.IsCorrectCollapseDirection())
                {
                    splitter.OnCollapsed();
                }
                else if (!(bool)e.NewValue && splitter.IsCorrectCollapseDirection())
                {
                    splitter.OnExpanded();
                }
            }
        }

        private void OnToggleButtonClicked(object sender, RoutedEventArgs e)
        {
            SetCurrentValue(IsCollapsedProperty, !IsCollapsed);
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // Unhook the previous template's button so a re-templated control does not handle
            // clicks twice.
            if (toggleButton != null)
            {
                toggleButton.Click -= OnToggleButtonClicked;
            }

            toggleButton = Template.FindName("PART_ToggleButton", this) as ToggleButton;
            if (toggleButton != null)
            {
                toggleButton.Click += OnToggleButtonClicked;
            }
        }
    }
}
