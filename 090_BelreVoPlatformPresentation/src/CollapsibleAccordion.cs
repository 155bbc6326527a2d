using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// An extension of the Accordion template that implements the selector control, so that the tabs can be selected in
    /// arbitrary orientation that supports collapsed tab content that is resizable to certain collapse thresholds. 
    /// </summary>
    [TemplatePart(Name = ResizerPartName, Type = typeof(Thumb))]
    public class CollapsibleAccordion : Selector
    {
        private const string ResizerPartName = "PART_Resizer";

        /// <summary>
        /// Hysteresis around CollapseThreshold. With a threshold of 100, a drag expands only above
        /// 104 and collapses only below 96, so hovering near 100 does not flip the state back and
        /// forth.
        /// </summary>
        private const double ThresholdAdjustment = 4;

        #region Dependency Properties

        /// <summary>IsExpanded property</summary>
        public static readonly DependencyProperty IsExpandedProperty =
            DependencyProperty.Register("IsExpanded", typeof(bool), typeof(CollapsibleAccordion),
            new FrameworkPropertyMetadata(true,
            FrameworkPropertyMetadataOptions.AffectsMeasure | FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
            (d, e) => ((CollapsibleAccordion)d).OnIsExpandedChanged(e)));

        /// <summary>ExpandDirection property</summary>
        public static readonly DependencyProperty ExpandDirectionProperty =
            DependencyProperty.Register("ExpandDirection", typeof(ExpandDirection), typeof(CollapsibleAccordion),
            new FrameworkPropertyMetadata(ExpandDirection.Right, FrameworkPropertyMetadataOptions.AffectsMeasure));

        /// <summary>CollapseThreshold property</summary>
        public static readonly DependencyProperty CollapseThresholdProperty =
            DependencyProperty.Register("CollapseThreshold", typeof(double), typeof(CollapsibleAccordion),
            new FrameworkPropertyMetadata(double.NaN, FrameworkPropertyMetadataOptions.AffectsMeasure));

        /// <summary>IsResizable property</summary>
        public static readonly DependencyProperty IsResizableProperty =
            DependencyProperty.Register("IsResizable", typeof(bool), typeof(CollapsibleAccordion),
            new FrameworkPropertyMetadata(true, (s, e) => ((CollapsibleAccordion)s).OnIsResizableChanged(e)));

        /// <summary>Gets or sets whether Tab contents are shown</summary>
        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }

        /// <summary>Gets or sets in which direction the tabs are collapsed (opposite of the ExpandDirection usually)</summary>
        public ExpandDirection ExpandDirection
        {
            get { return (ExpandDirection)GetValue(ExpandDirectionProperty); }
            set { SetValue(ExpandDirectionProperty, value); }
        }

        /// <summary>Gets or seths the collapse threshold</summary>
        /// <remarks>If resizing, when size decreases tabs will be closed if the size is less than the threshold size.</remarks>
        public double CollapseThreshold
        {
            get { return (double)GetValue(CollapseThresholdProperty); }
            set { SetValue(CollapseThresholdProperty, value); }
        }

        /// <summary>Gets or sets whether the additional resizer widget is added</summary>
        public bool IsResizable
        {
            get { return (bool)GetValue(IsResizableProperty); }
            set { SetValue(IsResizableProperty, value); }
        }

        #endregion Dependency Properties

        #region Events

        /// <summary>Expanded Event</summary>
        public static readonly RoutedEvent ExpandedEvent =
            EventManager.RegisterRoutedEvent("Expanded", RoutingStrategy.Bubble,
            typeof(RoutedEventHandler), typeof(CollapsibleAccordion));

        /// <summary>
        /// Every change of IsExpanded raises exactly one of Expanded or Collapsed.
        /// </summary>
        private void OnIsExpandedChanged(DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                OnExpanded(new RoutedEventArgs(ExpandedEvent));
            }
            else
            {
                OnCollapsed(new RoutedEventArgs(CollapsedEvent));
            }
        }

        /// <summary>
        /// When resizing is turned off, the dragged size is dropped so layout goes back to the
        /// normal measure.
        /// </summary>
        private void OnIsResizableChanged(DependencyPropertyChangedEventArgs e)
        {
            if (!(bool)e.NewValue)
            {
                // Reset any previously set user size
                _ResizedSize = double.NaN;

                InvalidateMeasure();
            }
        }

        /// <summary>Provides class handling for the routed event during the bubbling phase of the route.</summary>
        public event RoutedEventHandler Expanded
        {
            add { AddHandler(ExpandedEvent, value); }
            remove { RemoveHandler(ExpandedEvent, value); }
        }

        /// <summary>Collapsed Event</summary>
        public static readonly RoutedEvent CollapsedEvent =
            EventManager.RegisterRoutedEvent("Collapsed", RoutingStrategy.Bubble,
            typeof(RoutedEventHandler), typeof(CollapsibleAccordion));

        /// <summary>Provides class handling for the routed event during the bubbling phase of the route.</summary>
        public event RoutedEventHandler Collapsed
        {
            add { AddHandler(CollapsedEvent, value); }
            remove { RemoveHandler(CollapsedEvent, value); }
        }

        #endregion Events

        #region Event Overriders

        protected virtual void OnExpanded(RoutedEventArgs e)
        {
            RaiseEvent(new RoutedEventArgs(ExpandedEvent));
        }

        /// <summary>
        /// Collapsing discards the dragged size, so the next expansion starts from the natural
        /// size.
        /// </summary>
        protected virtual void OnCollapsed(RoutedEventArgs e)
        {
            // Reset any previously set user size
            _ResizedSize = double.NaN;

            InvalidateMeasure();

            RaiseEvent(new RoutedEventArgs(CollapsedEvent));
        }

        #endregion Event Overriders

        #region Commands

        /// <summary>
        /// Command to expand the accordion view.
        /// </summary>
        public static readonly RoutedUICommand ExpandCommand =
            new RoutedUICommand("Expand", "ExpandCommand", typeof(CollapsibleAccordion));

        /// <summary>
        /// Command to collapse the accordion view.
        /// </summary>
        public static readonly RoutedUICommand CollapseCommand =
            new RoutedUICommand("Collapse", "CollapseCommand", typeof(CollapsibleAccordion));

        #endregion Commands

        static CollapsibleAccordion()
        {
            //  This OverrideMetadata call tells the system that this element wants to provide
            //  a style that is different than its base class.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(CollapsibleAccordion),
                new FrameworkPropertyMetadata(typeof(CollapsibleAccordion)));
        }

        /// <summary>
        /// Creates a new CollapsibleAccordion.
        /// </summary>
        public CollapsibleAccordion()
        {
            // Setup Command Binding
            CommandBindings.Add(new CommandBinding(ExpandCommand, OnExpandExecuted));
            // The bindings sit on the control itself, so only commands routed through this control
            // are handled here.
            CommandBindings.Add(new CommandBinding(CollapseCommand, OnCollapseExecuted));
        }

        private double _ResizedSize = double.NaN;

        private Thumb _Resizer;

        /// <summary>
        /// The accordion is expanded before anything is selected.
        /// </summary>
        void OnExpandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            IsExpanded = true;

            if (e.Parameter != null)
            {
                object item = e.Parameter;
                // The parameter may be a container or a data item; a container is mapped back to
                // its item, because SelectedItem holds items.
                if (item is CollapsibleAccordionItem)
                {
                    item = ItemContainerGenerator.ItemFromContainer((DependencyObject)item);
                }
                SelectedItem = item;
            }
        }

        void OnCollapseExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            IsExpanded = false;
        }

        /// <summary>
        /// Selection changed event, to only allow selection events to occur via explicit selection commands.
        /// </summary>
        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            var addedItems = e.AddedItems.Cast<object>();
            // When the first added item differs from SelectedItem, SelectedItem is set to it and
            // the event is marked handled; base handling still runs afterwards.
            if (addedItems.Any() && addedItems.First() != SelectedItem) //Another Item was Selected in the Binding.
            {
                e.Handled = true;
                SelectedItem = addedItems.First();
            }
            base.OnSelectionChanged(e);
        }

        /// <summary>Template changed Event</summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // PART_Resizer may be missing or of another type, which gives null. SetResizer unhooks
            // any earlier thumb, so re-templating does not leave a stale handler.
            var resizer = GetTemplateChild(ResizerPartName) as Thumb;
            SetResizer(resizer);
        }

        private bool IsResizeVertical
        {
            get { return ExpandDirection == ExpandDirection.Up || ExpandDirection == ExpandDirection.Down; }
        }

        private bool IsResizeReversed
        {
            get { return ExpandDirection == ExpandDirection.Left || ExpandDirection == ExpandDirection.Up; }
        }

        private void SetResizer(Thumb resizer)
        {
            if (_Resizer != null)
            {
                _Resizer.DragDelta -= OnResizeDelta;
            }

            _Resizer = resizer;

            if (_Resizer != null)
            {
                _Resizer.DragDelta += OnResizeDelta;
            }

        }

        private void OnResizeDelta(object sender, DragDeltaEventArgs e)
        {
            ResizeDimensionOf(ActualWidth, ActualHeight);

            // ExpandDirection picks the axis: Up and Down use vertical drag, Left and Right use
            // horizontal. For Left and Up the sign is flipped, so dragging toward the origin grows
            // the control.
            double change = ResizeDimensionOf(e.HorizontalChange, e.VerticalChange);

            // Determine if we need a negative adjustment
            if (IsResizeReversed)
                change = -change;

            double minimum = ResizeDimensionOf(MinWidth, MinHeight);
            minimum = double.IsNaN(minimum) ? 0 : minimum;

            double maximum = ResizeDimensionOf(MaxWidth, MaxHeight);
            maximum = double.IsNaN(maximum) ? double.PositiveInfinity : maximum;

            // New size is the current size plus the drag, clamped to the Min and Max sizes. For
            // example, ActualWidth 300 with a -20 horizontal drag and ExpandDirection Left gives
            // 320.
            double resized = ResizeDimensionOf(ActualWidth, ActualHeight) + change;

            if (resized < minimum)
                resized = minimum;
            if (resized > maximum)
                resized = maximum;

            // Add an adjustment to debounce expand/collapse thresholds
            if (!IsExpanded && resized > CollapseThreshold + ThresholdAdjustment)
                IsExpanded = true;
            // With the default NaN threshold both comparisons are false, so dragging never changes
            // IsExpanded.
            if (IsExpanded && resized < CollapseThreshold - ThresholdAdjustment)
                IsExpanded = false;

            // Do not resize if we decided to collapse...
            if (!IsExpanded)
                resized = double.NaN;

            // NaN means there is no user size; measure then falls back to the base layout.
            _ResizedSize = resized;

            // Must invalidate measure declaratively, OnMeasure doesn't inform us we need to remeasure
            InvalidateMeasure();
        }

        /// <summary>
        /// Only the resize axis is forced to the dragged size; the other axis keeps the content's
        /// measured size. For example, a vertical drag to 250 returns a height of 250 whatever the
        /// content asks for.
        /// </summary>
        protected override Size MeasureOverride(Size constraint)
        {
            // Use resized value, if there is one
            if (double.IsNaN(_ResizedSize))
            {
                return base.MeasureOverride(constraint);
            }

            if (IsResizeVertical)
            {
                constraint.Height = _ResizedSize;
            }
            else
            {
                constraint.Width = _ResizedSize;
            }

            Size result = base.MeasureOverride(constraint);

            // Inform the panel desired size is only resized value along the resize axis
            return new Size
                       {
                           Width = !IsResizeVertical ? _ResizedSize : result.Width,
                           Height = IsResizeVertical ? _ResizedSize : result.Height
                       };
        }

        private double ResizeDimensionOf(double width, double height)
        {
            return IsResizeVertical ? height : width;
        }

        private double ResizeDimensionOf(Size sz)
        {
            return IsResizeVertical ? sz.Height : sz.Width;
        }

        /// <summary>
        /// Returns a container.
        /// </summary>
        protected override DependencyObject GetContainerForItemOverride()
        {
            return new CollapsibleAccordionItem();
        }

        /// <summary>
        /// Determines whether an object is a CollapsibleAccordionItem.
        /// </summary>
        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            // Items that are already CollapsibleAccordionItem are used directly; any other item is
            // wrapped in a new container.
            return item is CollapsibleAccordionItem;
        }
    }
}
