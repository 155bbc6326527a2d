/*
 * Lays out a tab control's tab headers in a single row or column, and lets the user scroll through
 * them and reorder them by dragging. Measure works out each header's size from the header layout
 * mode and records the extent and viewport. Arrange places the headers after a negative scroll
 * offset and opens a gap where a dragged tab would land. During a drag, mouse moves re-arrange the
 * panel, and a fast timer scrolls the panel while the pointer sits near an edge. A slower timer
 * waits until arranging has been quiet, then syncs OverflowItems with the headers that are not
 * fully in view.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Threading;

namespace BelreVo.Platform.Presentation
{
    public class ComponentTabPanel : Panel, IScrollInfo
    {
        #region declarations

        /// <summary>
        /// Background-priority timer that debounces overflow updates: it is created on Loaded and
        /// torn down on Unloaded.
        /// </summary>
        private DispatcherTimer _restTimer;
        /// <summary>
        /// Set by every arrange and cleared by every rest-timer tick, so a tick that finds it false
        /// knows no arrange happened during the last interval.
        /// </summary>
        private bool _ArrangedSinceLastTick = false;
        /// <summary>
        /// Set by every arrange and cleared once the rest timer has refreshed OverflowItems, so the
        /// refresh runs only after at least one arrange.
        /// </summary>
        private bool _EnsuredNeedsUpdating = false;
        /// <summary>
        /// Raised by OnVisualChildrenChanged and consumed by the next ArrangeOverride, which then
        /// forces a fresh measure.
        /// </summary>
        private bool _visualChildrenJustChanged = false;
        /// <summary>
        /// Per-child header sizes chosen by the non-Condensed branch of MeasureHorizontal, and read
        /// back by GetElementSize in Stretch mode on a horizontal strip.
        /// </summary>
        private IDictionary<FrameworkElement, Size> _finalSizes = new Dictionary<FrameworkElement, Size>();

        /// <summary>
        /// Target slot for the dragged tab, counted among the visible children other than the
        /// dragged one; -1 means no slot has been chosen yet.
        /// </summary>
        private int _dropTabIndex = -1;
        /// <summary>
        /// Tab currently being dragged; IsDragging is true exactly while this is non-null.
        /// </summary>
        private TabItem _dragDropTab = null;
        /// <summary>
        /// Mouse-down point minus the scroll offset, so the drag offset computed from it carries
        /// the current scroll into the dragged tab's arranged position.
        /// </summary>
        private Point _dragStartPoint;
        private Point _dragCurrentPoint;
        /// <summary>
        /// Pointer movement since the drag began, in panel coordinates plus scroll offset; its sign
        /// picks the left/up or right/down branch in arranging.
        /// </summary>
        private double _dragOffsetX;
        private double _dragOffsetY;
        /// <summary>
        /// Kept alongside _dragDropTab; it stops a second drag from starting, and it decides
        /// whether SetHorizontalOffset and SetVerticalOffset call DropTab.
        /// </summary>
        private bool _isDragging;

        /// <summary>
        /// Press position and pressed tab, recorded on every preview mouse-down; a drag can start
        /// only while both are set, and DropTab clears them.
        /// </summary>
        private Point? _downPoint = null;
        private TabItem _downTab = null;

        /// <summary>
        /// Set in DropTab when a move is raised, to the dragged tab's last arranged position and
        /// desired size; this class does not read them again.
        /// </summary>
        protected Point? _droppedTabPoint = null;
        protected Size? _droppedTabSize = null;
        protected bool _addedBecauseOfMove = false;

        /// <summary>
        /// Render-priority 20 ms timer that steps the scroll offset while any edge-scrolling flag
        /// is set; UpdateIsEdgeScrolling turns it on and off.
        /// </summary>
        private DispatcherTimer _feedbackTimer;

        /// <summary>
        /// Registers every dependency property and the routed event once per type. Each read-only
        /// property keeps its key private, so only this class and derived classes can change it,
        /// through the protected Set methods.
        /// </summary>
        static ComponentTabPanel()
        {
            IsOverflowedPropertyKey = DependencyProperty.RegisterReadOnly("IsOverflowed", typeof(bool), typeof(ComponentTabPanel),
                new FrameworkPropertyMetadata(false, OnIsOverflowedChanged));
            IsOverflowedProperty = IsOverflowedPropertyKey.DependencyProperty;

            // Defaults to 10 device-independent units; coercion turns negative values into 0.
            StartDragDistanceProperty = DependencyProperty.Register("StartDragDistance", typeof(double), typeof(ComponentTabPanel),
                new FrameworkPropertyMetadata(10.0,
                    new PropertyChangedCallback(OnStartDragDistanceChanged),
                        new CoerceValueCallback(CoerceStartDragDistance)));

            EdgeScrollThicknessProperty = DependencyProperty.Register("EdgeScrollThickness", typeof(Thickness), typeof(ComponentTabPanel),
                new FrameworkPropertyMetadata(new Thickness(20, 20, 20, 20),
                    new PropertyChangedCallback(OnEdgeScrollThicknessChanged),
                        new CoerceValueCallback(CoerceEdgeScrollThickness)));

            IsLeftEdgeScrollingPropertyKey = DependencyProperty.RegisterReadOnly("IsLeftEdgeScrolling", typeof(bool), typeof(ComponentTabPanel),
                new FrameworkPropertyMetadata((bool)false));
            IsLeftEdgeScrollingProperty = IsLeftEdgeScrollingPropertyKey.DependencyProperty;

            IsTopEdgeScrollingPropertyKey = DependencyProperty.RegisterReadOnly("IsTopEdgeScrolling", typeof(bool), typeof(ComponentTabPanel),
                new FrameworkPropertyMetadata((bool)false));
            IsTopEdgeScrollingProperty = IsTopEdgeScrollingPropertyKey.DependencyProperty;

            IsRightEdgeScrollingPropertyKey = DependencyProperty.RegisterReadOnly("IsRightEdgeScrolling", typeof(bool), typeof(ComponentTabPanel),
                new FrameworkPropertyMetadata((bool)false));
            IsRightEdgeScrollingProperty = IsRightEdgeScrollingPropertyKey.DependencyProperty;

            IsBottomEdgeScrollingPropertyKey = DependencyProperty.RegisterReadOnly("IsBottomEdgeScrolling", typeof(bool), typeof(ComponentTabPanel),
                new FrameworkPropertyMetadata((bool)false));
            IsBottomEdgeScrollingProperty = IsBottomEdgeScrollingPropertyKey.DependencyProperty;

            DragScrollSpeedProperty = DependencyProperty.Register("DragScrollSpeed", typeof(double), typeof(ComponentTabPanel),
                new FrameworkPropertyMetadata(10.0,
                    new PropertyChangedCallback(OnDragScrollSpeedChanged),
                        new CoerceValueCallback(CoerceDragScrollSpeed)));

            // Changing this flag invalidates measure on the panel and on its parent.
            IsChildBeingDraggedPropertyKey = DependencyProperty.RegisterReadOnly("IsChildBeingDragged", typeof(bool), typeof(ComponentTabPanel),
                new FrameworkPropertyMetadata(
                    false,
                    FrameworkPropertyMetadataOptions.AffectsMeasure | FrameworkPropertyMetadataOptions.AffectsParentMeasure
                    ));
                          
            IsChildBeingDraggedProperty = IsChildBeingDraggedPropertyKey.DependencyProperty;

            // Bubbling, so an ancestor such as the owning tab control can handle moves that are
            // raised here.
            TabMovedEvent = EventManager.RegisterRoutedEvent("TabMoved", RoutingStrategy.Bubble, typeof(TabMovedEventHandler), typeof(ComponentTabPanel));
            // Reuses the tab control's HeaderLayoutMode property on this panel rather than
            // registering a separate one.
            ComponentTabPanel.HeaderLayoutModeProperty = ComponentTabControl.HeaderLayoutModeProperty.AddOwner(typeof(ComponentTabPanel));
        }

        #endregion

        #region ctors and helpers

        /// <summary>
        /// Creates both timers on first load. The null checks mean a panel that is unloaded and
        /// then loaded again gets fresh timers.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            if (_restTimer == null)
            {
                _restTimer = new DispatcherTimer(DispatcherPriority.Background, this.Dispatcher);
                // 500 ms interval: an overflow refresh runs on the first tick that comes a full
                // interval after the last arrange, which is between 500 and 1000 ms after it.
                _restTimer.Interval = new TimeSpan(0, 0, 0, 0, 500);
                _restTimer.Tick += new EventHandler(_restTimer_Tick);
                _restTimer.IsEnabled = true;
            }

            if (_feedbackTimer == null)
            {
                // This constructor attaches OnFeedback as the Tick handler; UpdateIsEdgeScrolling
                // later switches the timer through IsEnabled.
                _feedbackTimer = new DispatcherTimer(new TimeSpan(0, 0, 0, 0, 20), DispatcherPriority.Render, OnFeedback, this.Dispatcher);
            }
        }

        /// <summary>
        /// Stops both timers and detaches their handlers, then drops the references so the next
        /// OnLoaded creates new ones. UpdateIsEdgeScrolling uses _feedbackTimer, so code that
        /// reaches it expects the panel to be loaded.
        /// </summary>
        private void OnUnloaded(object sender, RoutedEventArgs e)
        {
            if (_restTimer != null)
            {
                _restTimer.IsEnabled = false;
                _restTimer.Tick -= new EventHandler(_restTimer_Tick);
                _restTimer = null;
            }

            if (_feedbackTimer != null)
            {
                _feedbackTimer.IsEnabled = false;
                _feedbackTimer.Tick -= new EventHandler(OnFeedback);
                _feedbackTimer = null;
            }
        }

        #endregion

        #region Panel

        /// <summary>
        /// Child position from the most recent arrange, keyed by element. ArrangeOverride clears
        /// it, so it only ever holds positions from one pass.
        /// </summary>
        Dictionary<object, Point> TranslatePointCache = new Dictionary<object, Point>();

        /// <summary>
        /// Hooks Loaded and Unloaded so the timers live only while the panel is in a loaded tree.
        /// The two collections are created here and are never replaced.
        /// </summary>
        public ComponentTabPanel()
            : base()
        {
            this.Loaded += new RoutedEventHandler(OnLoaded);
            this.Unloaded += new RoutedEventHandler(OnUnloaded);

            OverflowItems = new ObservableCollection<object>();
            ElementsEntirelyInViewport = new List<FrameworkElement>();
        }

        /// <summary>
        /// When true, DropTab leaves IsChildBeingDragged as it is; AnimationEnded then sets it from
        /// the drag state.
        /// </summary>
        protected bool IsAnimated { get; set; }

        /// <summary>
        /// The setter calls the start or end hook only on a real change, and before the field is
        /// stored, so the hooks still see the old value in _isAnimating.
        /// </summary>
        protected bool IsAnimating
        {
            get { return _isAnimating; }
            set
            {
                if (value != _isAnimating)
                {
                    if (value)
                        AnimationStarted();
                    else
                        AnimationEnded();
                }
                _isAnimating = value;
            }
        }

        private bool _isAnimating;

        private void AnimationStarted()
        {
        }

        /// <summary>
        /// Brings IsChildBeingDragged back in line with the drag state once an animation finishes;
        /// this covers the case where DropTab skipped it because IsAnimated was true.
        /// </summary>
        private void AnimationEnded()
        {
            SetIsChildBeingDragged(_isDragging);
        }

        #endregion

        #region IsOverflowed

        private static readonly DependencyPropertyKey IsOverflowedPropertyKey;
        public static readonly DependencyProperty IsOverflowedProperty;

        public bool IsOverflowed
        {
            get { return (bool)GetValue(IsOverflowedProperty); }
        }

        /// <summary>
        /// Called from EnsureOverflowedItems on every measure pass; the change callback fires only
        /// when the value actually flips.
        /// </summary>
        protected void SetIsOverflowed(bool value)
        {
            SetValue(IsOverflowedPropertyKey, value);
        }

        /// <summary>
        /// Static bridge from the dependency property system to the virtual instance hook, so
        /// derived classes can react to overflow changes by overriding it.
        /// </summary>
        private static void OnIsOverflowedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ComponentTabPanel source = (ComponentTabPanel)d;
            bool oldIsOverflowed = (bool)e.OldValue;
            bool newIsOverflowed = source.IsOverflowed;
            source.OnIsOverflowedChanged(oldIsOverflowed, newIsOverflowed);
        }

        protected virtual void OnIsOverflowedChanged(bool oldIsOverflowed, bool newIsOverflowed)
        {
        }

        #endregion

        #region OverflowItems

        // Overflow items are the visible children that are not entirely within the viewport.
        public System.Collections.ObjectModel.ObservableCollection<object> OverflowItems { get; private set; }

        #endregion

        #region StartDragDistance

        /// <summary>
        /// StartDragDistance sets how far a drag has to go before the tab begins dragging.
        /// Stops accidental tab moves.
        /// </summary>
        public double StartDragDistance
        {
            get { return (double)GetValue(StartDragDistanceProperty); }
            set { SetValue(StartDragDistanceProperty, value); }
        }

        /// <summary>
        /// StartDragDistance sets how far a drag has to go before the tab begins dragging.
        /// Stops accidental tab moves.
        /// </summary>
        public static readonly DependencyProperty StartDragDistanceProperty;

        private static void OnStartDragDistanceChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ComponentTabPanel source = (ComponentTabPanel)d;
            double oldStartDragDistance = (double)e.OldValue;
            double newStartDragDistance = source.StartDragDistance;
            source.OnStartDragDistanceChanged(oldStartDragDistance, newStartDragDistance);
        }

        protected virtual void OnStartDragDistanceChanged(double oldStartDragDistance, double newStartDragDistance)
        {
        }

        /// <summary>
        /// Clamps negative distances to 0; for example -5 becomes 0, and then any pointer movement
        /// larger than zero starts a drag.
        /// </summary>
        private static object CoerceStartDragDistance(DependencyObject d, object value)
        {
            ComponentTabPanel source = (ComponentTabPanel)d;
            double returnValue = (double)value;

            returnValue = returnValue < 0 ? 0 : returnValue;
            return returnValue;
        }

        #endregion

        #region EdgeScrollThickness

        public Thickness EdgeScrollThickness
        {
            get { return (Thickness)GetValue(EdgeScrollThicknessProperty); }
            set { SetValue(EdgeScrollThicknessProperty, value); }
        }

        public static readonly DependencyProperty EdgeScrollThicknessProperty;

        private static void OnEdgeScrollThicknessChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ComponentTabPanel source = (ComponentTabPanel)d;
            Thickness oldEdgeScrollThickness = (Thickness)e.OldValue;
            Thickness newEdgeScrollThickness = source.EdgeScrollThickness;
            source.OnEdgeScrollThicknessChanged(oldEdgeScrollThickness, newEdgeScrollThickness);
        }

        protected virtual void OnEdgeScrollThicknessChanged(Thickness oldEdgeScrollThickness, Thickness newEdgeScrollThickness)
        {
        }

        private static object CoerceEdgeScrollThickness(DependencyObject d, object value)
        {
            ComponentTabPanel source = (ComponentTabPanel)d;
            return (Thickness)value;
        }

        /// <summary>
        /// The four edge-scrolling flags are always written together by UpdateIsEdgeScrolling. The
        /// drag code sets at most one of them at a time, and GiveFeedbackInternal scrolls according
        /// to them.
        /// </summary>
        public bool IsLeftEdgeScrolling
        {
            get { return (bool)GetValue(IsLeftEdgeScrollingProperty); }
        }

        protected void SetIsLeftEdgeScrolling(bool value)
        {
            SetValue(IsLeftEdgeScrollingPropertyKey, value);
        }

        public bool IsTopEdgeScrolling
        {
            get { return (bool)GetValue(IsTopEdgeScrollingProperty); }
        }

        protected void SetIsTopEdgeScrolling(bool value)
        {
            SetValue(IsTopEdgeScrollingPropertyKey, value);
        }

        public bool IsRightEdgeScrolling
        {
            get { return (bool)GetValue(IsRightEdgeScrollingProperty); }
        }

        protected void SetIsRightEdgeScrolling(bool value)
        {
            SetValue(IsRightEdgeScrollingPropertyKey, value);
        }

        public bool IsBottomEdgeScrolling
        {
            get { return (bool)GetValue(IsBottomEdgeScrollingProperty); }
        }

        protected void SetIsBottomEdgeScrolling(bool value)
        {
            SetValue(IsBottomEdgeScrollingPropertyKey, value);
        }

        private static readonly DependencyPropertyKey IsLeftEdgeScrollingPropertyKey;
        public static readonly DependencyProperty IsLeftEdgeScrollingProperty;

        private static readonly DependencyPropertyKey IsTopEdgeScrollingPropertyKey;
        public static readonly DependencyProperty IsTopEdgeScrollingProperty;

        private static readonly DependencyPropertyKey IsRightEdgeScrollingPropertyKey;
        public static readonly DependencyProperty IsRightEdgeScrollingProperty;

        private static readonly DependencyPropertyKey IsBottomEdgeScrollingPropertyKey;
        public static readonly DependencyProperty IsBottomEdgeScrollingProperty;

        #endregion

        #region Drag Scroll Speed

        /// <summary>
        /// Units moved per feedback-timer tick while edge scrolling, and also the step of the Line
        /// methods. With the default 10 and a 20 ms tick, that comes to about 500 units per second.
        /// Negative values are coerced to 0.
        /// </summary>
        public double DragScrollSpeed
        {
            get { return (double)GetValue(DragScrollSpeedProperty); }
            set { SetValue(DragScrollSpeedProperty, value); }
        }

        public static readonly DependencyProperty DragScrollSpeedProperty;

        private static void OnDragScrollSpeedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ComponentTabPanel source = (ComponentTabPanel)d;
            double oldDragScrollSpeed = (double)e.OldValue;
            double newDragScrollSpeed = source.DragScrollSpeed;
            source.OnDragScrollSpeedChanged(oldDragScrollSpeed, newDragScrollSpeed);
        }

        protected virtual void OnDragScrollSpeedChanged(double oldDragScrollSpeed, double newDragScrollSpeed)
        {
        }

        private static object CoerceDragScrollSpeed(DependencyObject d, object value)
        {
            ComponentTabPanel source = (ComponentTabPanel)d;
            double returnValue = (double)value;

            returnValue = returnValue < 0 ? 0 : returnValue;
            return returnValue;
        }

        #endregion

        #region HeaderSizeMode

        /// <summary>
        /// Picks the horizontal sizing strategy: Condensed shrinks headers to fit, and any other
        /// mode spreads the viewport width evenly across the headers. Stretch also makes
        /// GetElementSize read the sizes chosen in measure.
        /// </summary>
        public HeaderLayoutMode HeaderLayoutMode
        {
            get { return (HeaderLayoutMode)GetValue(HeaderLayoutModeProperty); }
            set { SetValue(HeaderLayoutModeProperty, value); }
        }

        public static DependencyProperty HeaderLayoutModeProperty;

        #endregion

        #region IsChildBeingDragged

        private static readonly DependencyPropertyKey IsChildBeingDraggedPropertyKey;

        public static readonly DependencyProperty IsChildBeingDraggedProperty;
        public bool IsChildBeingDragged
        {
            get { return (bool)GetValue(IsChildBeingDraggedProperty); }
        }

        /// <summary>
        /// Also called from the drag start, DropTab and AnimationEnded; because the property
        /// affects measure, each change re-measures this panel and its parent.
        /// </summary>
        protected void SetIsChildBeingDragged(bool value)
        {
            SetValue(IsChildBeingDraggedPropertyKey, value);
        }

        #endregion

        #region Event: TabMoved

        public static readonly RoutedEvent TabMovedEvent;

        public event TabMovedEventHandler TabMoved
        {
            add
            {
                AddHandler(TabMovedEvent, value);
            }
            remove
            {
                RemoveHandler(TabMovedEvent, value);
            }
        }

        /// <summary>
        /// Raises TabMoved from this panel and returns the arguments, so the caller can inspect
        /// them after the handlers have run.
        /// </summary>
        protected TabMovedEventArgs RaiseTabMovedEvent(int fromIndex, int toIndex, object item)
        {
            return RaiseTabMovedEvent(this, fromIndex, toIndex, item);
        }

        /// <summary>
        /// Returns null, raising nothing, when there is no target; otherwise it builds the
        /// arguments, stamps them with TabMovedEvent and raises them through RoutedEventHelper.
        /// </summary>
        internal static TabMovedEventArgs RaiseTabMovedEvent(DependencyObject target, int fromIndex, int toIndex, object item)
        {
            if (target == null)
                return null;
            TabMovedEventArgs args = new TabMovedEventArgs(fromIndex, toIndex, item);
            args.RoutedEvent = TabMovedEvent;
            RoutedEventHelper.RaiseEvent(target, args);
            return args;
        }

        #endregion

        #region TemplateParent

        /// <summary>
        /// Null when the panel is not templated by a ComponentTabControl; DropTab dereferences it
        /// without a check.
        /// </summary>
        protected ComponentTabControl TemplateParent
        {
            get
            {
                return this.TemplatedParent as ComponentTabControl;
            }
        }

        /// <summary>
        /// Without a ComponentTabControl parent the strip is treated as docked at the top, so
        /// layout falls back to horizontal.
        /// </summary>
        private System.Windows.Controls.Dock TabStripPlacement
        {
            get
            {
                if (TemplateParent == null)
                    return System.Windows.Controls.Dock.Top;

                return TemplateParent.TabStripPlacement;
            }
        }

        #endregion

        #region VisibleChildren

        /// <summary>
        /// Children that are not Collapsed, rebuilt at the start of each measure. Hidden children
        /// stay in the list and still take space.
        /// </summary>
        protected List<FrameworkElement> VisibleChildren { get; set; }

        /// <summary>
        /// Goes through GetElementSize, so in horizontal Stretch mode this is the width chosen in
        /// measure rather than the child's desired width.
        /// </summary>
        private double GetWidthOfChild(FrameworkElement child)
        {
            return GetElementSize(child).Width;
        }

        private double GetHeightOfChild(FrameworkElement child)
        {
            return GetElementSize(child).Height;
        }

        /// <summary>
        /// Must run before any other layout code in a pass, because measuring, arranging, dragging
        /// and scrolling all index into this list.
        /// </summary>
        private void UpdateVisibleChildrenForThisLayoutPass()
        {
            VisibleChildren = (from c in this.InternalChildren.OfType<FrameworkElement>()
                               where c.Visibility != Visibility.Collapsed
                               select c).ToList();
        }

        #endregion

        #region Measuring (MeasureOverride)

        /// <summary>
        /// Top and Bottom docking lay the tabs out in a row; Left and Right lay them out in a
        /// column.
        /// </summary>
        protected bool IsTabStripHorizontal
        {
            get { return this.TabStripPlacement == Dock.Top || this.TabStripPlacement == Dock.Bottom; }
        }

        /// <summary>
        /// Sizes headers for a row. Height is the tallest child. The recorded viewport is the
        /// available size, which later bounds scrolling and overflow checks.
        /// </summary>
        private Size MeasureHorizontal(Size availableSize)
        {
            Size returnValue = new Size();

            // store the availableSize so we can use it during initat arrangement
            _viewport = availableSize;

            // Condensed mode gives each header its natural width when everything fits, and
            // otherwise takes the shortfall from each header in proportion to how far it can
            // shrink.
            if (this.HeaderLayoutMode == HeaderLayoutMode.Condensed)
            {
                // With unlimited width nothing needs to shrink, so each child is measured once at
                // its natural size.
                if (double.IsInfinity(availableSize.Width))
                {
                    foreach (FrameworkElement child in this.VisibleChildren)
                    {
                        child.Measure(availableSize);
                    }
                }
                else
                {
                    // Each child is measured twice: once freely, and once at its MinWidth. The
                    // difference between the two is how much that header can give up.
                    Dictionary<UIElement, double> extraSpaceByChild = new Dictionary<UIElement, double>();
                    Dictionary<UIElement, Size> desiredSizeByChild = new Dictionary<UIElement, Size>();
                    foreach (FrameworkElement child in this.VisibleChildren)
                    {
                        child.Measure(availableSize);
                        Size desiredChildSize = child.DesiredSize;
                        desiredSizeByChild[child] = child.DesiredSize;
                        // This second measure leaves each child's DesiredSize at its minimum
                        // width, which the check below sums.
                        child.Measure(new Size(child.MinWidth, availableSize.Height));
                        Size minimumChildSize = child.DesiredSize;
                        extraSpaceByChild[child] = desiredChildSize.Width - minimumChildSize.Width;
                    }
                    // Example: header A wants 120 and can shrink to 60 (extra 60), header B wants
                    // 80 and can shrink to 60 (extra 20). Total extra is 80, so A's share is 0.75
                    // and B's is 0.25.
                    double totalExtraSpace = extraSpaceByChild.Sum(c => c.Value);
                    var extraSpacePercentbyChild = extraSpaceByChild.ToDictionary(c => c.Key, c => c.Value / totalExtraSpace);

                    double totalDesiredWidth = desiredSizeByChild.Sum(c => c.Value.Width);
                    // Sums the minimum widths left by the second measure. When even those do not
                    // fit, nothing is re-measured and every header stays at its minimum.
                    if(this.VisibleChildren.Sum(c => c.DesiredSize.Width) < availableSize.Width)
                    {
                        double totalExtraWidth = availableSize.Width - totalDesiredWidth;

                        // Natural widths fit in the available space, so every child is measured
                        // freely again and keeps its desired width.
                        if (totalExtraWidth > 0) // give it back as is, we are fat and happy
                        {
                            foreach (FrameworkElement child in this.VisibleChildren)
                            {
                                child.Measure(availableSize);
                            }
                        }
                        else // shrink proportionally by the amount greater than the total extra space proportion rate
                        {
                            // Continuing the example with 150 available: the shortfall is 150 -
                            // 200 = -50. A is measured at 120 - 37.5 = 82.5 and B at 80 - 12.5 =
                            // 67.5, which adds up to exactly 150.
                            foreach (FrameworkElement child in this.VisibleChildren)
                            {
                                var childPortionsOfOffsetSizeToSubtract = Math.Abs(totalExtraWidth) * extraSpacePercentbyChild[child];
                                var originalChildMeasure = desiredSizeByChild[child];
                                var childMeasure = originalChildMeasure.Width - childPortionsOfOffsetSizeToSubtract;
                                child.Measure(new Size(childMeasure, availableSize.Height));
                            }
                        }
                    }
                }
                // A stretched panel with a finite width reports the full available width;
                // otherwise it reports the summed header widths.
                if (this.HorizontalAlignment == HorizontalAlignment.Stretch)
                {
                    returnValue.Width = double.IsInfinity(availableSize.Width) ? this.VisibleChildren.Sum(c => c.DesiredSize.Width) : availableSize.Width;
                }
                else
                {
                    returnValue.Width = this.VisibleChildren.Sum(c => c.DesiredSize.Width);
                }

            }
            else
            {
                // we want to let the width expand to exactly the availableSize if emptyDesired > availableSize
                // or let the widths take the width of their children (extent)
                double tabWidth = _viewport.Width / this.VisibleChildren.Count();
                // Two candidate sizes per child. Maximized uses MaxWidth, or the even share when
                // MaxWidth is unset or infinite. Expanded uses the even share, but never less than
                // MinWidth.
                Dictionary<FrameworkElement, Size> maximizedChildSizes = new Dictionary<FrameworkElement, Size>();
                Dictionary<FrameworkElement, Size> expandedChildSizes = new Dictionary<FrameworkElement, Size>();
                double emptyDesiredChildWidth = 0;               

                foreach (FrameworkElement child in this.VisibleChildren)
                {
                    child.Measure(availableSize);
                    // Example: 600 wide with three tabs gives an even share of 200. A tab with
                    // MaxWidth 150 gets 150 here, and a tab without a MaxWidth gets 200.
                    maximizedChildSizes[child] = new Size((double.IsInfinity(child.MaxWidth) || Double.IsNaN(child.MaxWidth)) ? tabWidth : child.MaxWidth, child.DesiredSize.Height);
                    expandedChildSizes[child] = new Size((tabWidth < child.MinWidth) ? child.MinWidth : tabWidth, child.DesiredSize.Height);
                    emptyDesiredChildWidth += child.DesiredSize.Width;
                }

                // Maximized sizes are used only when their total is strictly less than the
                // viewport. Three tabs with MaxWidth 150 total 450, which is under 600, so each
                // gets 150. Three unconstrained tabs total exactly 600, which is not less, so the
                // expanded sizes apply instead.
                if (maximizedChildSizes.Values.Select(value => value.Width).Sum() < _viewport.Width)
                {
                    returnValue.Width = maximizedChildSizes.Values.Select(value => value.Width).Sum();
                    _finalSizes = maximizedChildSizes;
                }
                else if (Math.Abs(_viewport.Width - expandedChildSizes.Values.Select(value => value.Width).Sum()) >= 0)
                {
                    returnValue.Width = expandedChildSizes.Values.Select(value => value.Width).Sum();
                    _finalSizes = expandedChildSizes;
                }
                else
                {
                    returnValue.Width = emptyDesiredChildWidth;
                    _finalSizes = this.VisibleChildren.ToDictionary(child => child, child => child.DesiredSize);
                }

                // Re-measures each child at its chosen size, so DesiredSize matches what
                // ArrangeHorizontal will hand it.
                foreach (FrameworkElement child in this.VisibleChildren)
                {
                    child.Measure(GetElementSize(child));
                }
            }

            // Rows take the tallest header's height; Max needs at least one child, which
            // MeasureOverride guarantees.
            returnValue.Height = this.VisibleChildren.Max(c => c.DesiredSize.Height);

            return returnValue;
        }

        /// <summary>
        /// Sizes headers for a column: each child keeps its natural size, the height is the sum of
        /// the heights and the width is the widest child.
        /// </summary>
        private Size MeasureVertical(Size availableSize)
        {
            Size returnValue = new Size();

            // store the availableSize so we can use it during initat arrangement
            _viewport = availableSize;

            foreach (FrameworkElement child in this.VisibleChildren)
            {
                child.Measure(availableSize);
            }
            returnValue.Height = this.VisibleChildren.Sum(c => c.DesiredSize.Height);
            returnValue.Width = this.VisibleChildren.Max(c => c.DesiredSize.Width);

            return returnValue;
        }

        /// <summary>
        /// Refreshes the visible list, measures along the strip's axis, and records the result as
        /// the scroll extent. It then re-clamps the offsets and updates IsOverflowed. With no
        /// visible children it returns an empty size and leaves the extent, viewport and overflow
        /// flag unchanged.
        /// </summary>
        protected override Size MeasureOverride(Size availableSize)
        {
            UpdateVisibleChildrenForThisLayoutPass();

            // ArrangeOverride and the Max calls in the measure helpers depend on this early return
            // when there are no visible children.
            if (this.VisibleChildren.Count == 0)
                return new Size(0, 0);

            Size returnValue = this.IsTabStripHorizontal ? MeasureHorizontal(availableSize) : MeasureVertical(availableSize);

            // The extent is the total header length used by IScrollInfo and by the offset clamps.
            _extent = returnValue;

            // Runs after the extent and viewport are updated, so an offset that no longer fits is
            // pulled back into range.
            ValidateViewPort();
            EnsureOverflowedItems();
            return returnValue;
        }

        /// <summary>
        /// Compares the extent with the viewport along the strip's axis, with one unit of
        /// tolerance. An extent of 401 against a viewport of 400 is not overflowed; 401.5 is.
        /// </summary>
        private void EnsureOverflowedItems()
        {
            switch (this.IsTabStripHorizontal)
            {
                case true:
                    SetIsOverflowed(_extent.Width > _viewport.Width + 1);
                    break;
                default:
                    SetIsOverflowed(_extent.Height > _viewport.Height + 1);
                    break;
            }
        }

        #endregion

        #region Arranging (ArrangeOverride)

        /// <summary>
        /// Point where dragged element should be if it did not change its size
        /// </summary>
        private Point GetExpectedTopLeftOfTabBeingDragged()
        {
            // Sums both the widths and the heights of the children before the dragged tab, then
            // adds the drag offset; each arrange routine zeroes the cross axis. The dragged tab
            // must be in VisibleChildren.
            List<FrameworkElement> vcList = this.VisibleChildren.GetRange(0, this.VisibleChildren.IndexOf(_dragDropTab));
            var offsetX = (double)vcList.Sum(c => GetWidthOfChild(c)) + this._dragOffsetX;
            var offsetY = (double)vcList.Sum(c => GetHeightOfChild(c)) + this._dragOffsetY;
            return new Point(offsetX, offsetY);
        }

        /// <summary>
        /// Returns where the last arrange put the child, or (-1, -1) when the child was not
        /// arranged in that pass.
        /// </summary>
        protected Point TranslateChildToPanelUsingCachedPoints(FrameworkElement child)
        {
            if (!TranslatePointCache.ContainsKey(child))
            {
                return new Point(-1, -1);
            }

            return TranslatePointCache[child];
        }

        /// <summary>
        /// Called at the start of each arrange, so positions from children that have been removed
        /// do not survive.
        /// </summary>
        private void ClearChildLocationCache()
        {
            TranslatePointCache.Clear();
        }

        /// <summary>
        /// Cached points mix two things: the arranged coordinate along the strip, and the alignment
        /// offset inside the slot across it.
        /// </summary>
        private void CacheChildLocation(FrameworkElement element, Point point)
        {
            TranslatePointCache[element] = point;
        }

        /// <summary>
        /// Offset of a child inside a slot of the given height. For height 30 and child 20, Center
        /// gives 5 and Bottom gives 10; Top and Stretch give 0.
        /// </summary>
        private double FactorInVerticalAlignment(VerticalAlignment alignment, double height, double childHeight)
        {
            double value = 0;
            switch (alignment)
            {
                case VerticalAlignment.Center:
                    value = (height - childHeight) / 2;
                    break;
                case VerticalAlignment.Bottom:
                    value = (height - childHeight);
                    break;
                case VerticalAlignment.Stretch:
                case VerticalAlignment.Top:
                default:
                    break;
            }
            return value;
        }

        /// <summary>
        /// Horizontal counterpart of FactorInVerticalAlignment; it is used to work out the cached X
        /// position of children in a vertical strip.
        /// </summary>
        private double FactorInHorizontalAlignment(HorizontalAlignment alignment, double width, double childWidth)
        {
            double offset = 0;
            switch (alignment)
            {
                case HorizontalAlignment.Center:
                    // shift by half the widget width
                    offset = (width - childWidth) / 2;
                    break;
                case HorizontalAlignment.Right:
                    // shift over to have the widget's right edge on the container's right edge
                    offset = (width - childWidth);
                    break;
                case HorizontalAlignment.Stretch:
                case HorizontalAlignment.Left:
                default:
                    // we are left aligned by default
                    break;

            }
            return offset;
        }

        /// <summary>
        /// Places headers left to right, starting at the scroll offset. While dragging, the dragged
        /// tab follows the pointer and the other tabs open a gap where it would drop.
        /// </summary>
        private Size ArrangeHorizontal(Size finalSize)
        {
            // The offset is never positive, so starting here shifts earlier headers off the left
            // edge. For example, with an offset of -100 the first tab begins at -100.
            var currentPoint = new Point(_offset.X, 0);

            // Without a drag each child gets its measured width and the full panel height, packed
            // one after another.
            if (IsDragging == false)
            {
                // if no drags, do a simple layout
                foreach (FrameworkElement child in this.VisibleChildren)
                {
                    double childWidth = GetWidthOfChild(child);
                    Size childSize = new Size(childWidth, finalSize.Height);

                    child.Arrange(new Rect(currentPoint, childSize));
                    CacheChildLocation(child, new Point(currentPoint.X, FactorInVerticalAlignment(child.VerticalAlignment, finalSize.Height, child.DesiredSize.Height)));
                    currentPoint.X += childWidth;
                }
            }
            else
            {
                // While dragging, a child's width means its GetWidthOfChild value, and the gap
                // opened for the dragged tab is that same width.
                double childWidth = GetWidthOfChild(_dragDropTab);
                double childHeight = _dragDropTab.DesiredSize.Height;

                // Left upper point on screen where tab being dragged is supposed to be
                Point expectedTopLeft = GetExpectedTopLeftOfTabBeingDragged();
                // Only the X coordinate tracks the pointer; the dragged tab stays in the row.
                expectedTopLeft.Y = 0;

                // right lower point on screen where tab being dragged is supposed to be
                Point expectedBottomRight = new Point(expectedTopLeft.X + childWidth, expectedTopLeft.Y + childHeight);

                // Once the gap has been placed, every remaining child goes straight after it
                // without further tests.
                bool addedInMoreDraggedPosition = false; // bool to record for the drop position.
                // Counts only the non-dragged children, so the resulting drop index ignores the
                // dragged tab's own slot.
                int currentVisibleChildIndex = 0; // index for drop position increments

                foreach (FrameworkElement element in this.VisibleChildren)
                {
                    if (element != _dragDropTab)
                    {
                        // Example for a rightward drag: tabs 100 wide, tab 1 dragged 80 right, so
                        // its right edge is at 280. Tab 0's midpoint is 50 and 280 > 150, so it
                        // stays. Tab 2's midpoint is 150 and 280 > 250, so it stays. Tab 3's
                        // midpoint is 250 and 280 > 350 fails, so the gap opens before tab 3 and
                        // the drop index is 2.
                        double left = currentPoint.X + GetWidthOfChild(element) * 0.5; // horizontal midpoint of the non-dragged tab

                        // The sign of the drag offset picks the comparison. Going left tests the
                        // dragged tab's left edge against each midpoint; going right tests its
                        // right edge against the midpoint plus one tab width.
                        if (_dragOffsetX < 0) // dragging to the left
                        {
                            // A tab whose midpoint lies left of the dragged tab's left edge keeps
                            // its place; the first tab that fails this test gets the gap in front
                            // of it.
                            if (addedInMoreDraggedPosition || left < expectedTopLeft.X)
                            {
                                Size childSize = new Size(GetWidthOfChild(element), finalSize.Height);
                                element.Arrange(new Rect(currentPoint, childSize));
                                CacheChildLocation(element, new Point(currentPoint.X, FactorInVerticalAlignment(element.VerticalAlignment, finalSize.Height, element.DesiredSize.Height)));
                                currentPoint.X += GetWidthOfChild(element);
                            }
                            else
                            {
                                // Skips one dragged-tab width, then places this tab after the gap;
                                // its index among the non-dragged tabs becomes the drop slot.
                                currentPoint.X += GetWidthOfChild(_dragDropTab);
                                Size childSize = new Size(GetWidthOfChild(element), finalSize.Height);
                                element.Arrange(new Rect(currentPoint, childSize));
                                CacheChildLocation(element, new Point(currentPoint.X, FactorInVerticalAlignment(element.VerticalAlignment, finalSize.Height, element.DesiredSize.Height)));
                                currentPoint.X += GetWidthOfChild(element);
                                _dropTabIndex = currentVisibleChildIndex;
                                addedInMoreDraggedPosition = true;
                            }
                        }
                        else  // dragging to the right
                        {
                            // A tab stays in front of the gap while the dragged tab's right edge
                            // is further right than this tab's midpoint plus one dragged-tab
                            // width.
                            if (addedInMoreDraggedPosition || expectedBottomRight.X > left + GetWidthOfChild(_dragDropTab))
                            {
                                Size childSize = new Size(GetWidthOfChild(element), finalSize.Height);
                                element.Arrange(new Rect(currentPoint, childSize));
                                CacheChildLocation(element, new Point(currentPoint.X, FactorInVerticalAlignment(element.VerticalAlignment, finalSize.Height, element.DesiredSize.Height)));
                                currentPoint.X += GetWidthOfChild(element);
                            }
                            else
                            {
                                currentPoint.X += GetWidthOfChild(_dragDropTab);
                                Size childSize = new Size(GetWidthOfChild(element), finalSize.Height);
                                element.Arrange(new Rect(currentPoint, childSize));
                                CacheChildLocation(element, new Point(currentPoint.X, FactorInVerticalAlignment(element.VerticalAlignment, finalSize.Height, element.DesiredSize.Height)));
                                currentPoint.X += GetWidthOfChild(element);
                                _dropTabIndex = currentVisibleChildIndex;
                                addedInMoreDraggedPosition = true;
                            }
                        }
                        currentVisibleChildIndex++;
                    }
                }
                // No tab took the gap, so the drop slot is after every other tab, at the end of
                // the row.
                if (addedInMoreDraggedPosition == false)
                {
                    currentPoint.X += GetWidthOfChild(_dragDropTab);
                    _dropTabIndex = currentVisibleChildIndex;
                    addedInMoreDraggedPosition = true;
                }

                // Arranged last, at the pointer-driven position rather than the packed position,
                // so it is drawn over the neighbouring tabs.
                Size size = new Size(GetWidthOfChild(_dragDropTab), finalSize.Height);
                _dragDropTab.Arrange(new Rect(expectedTopLeft, size));
                CacheChildLocation(_dragDropTab, new Point(expectedTopLeft.X, FactorInVerticalAlignment(_dragDropTab.VerticalAlignment, finalSize.Height, _dragDropTab.DesiredSize.Height)));
            }

            return finalSize;
        }

        /// <summary>
        /// Column version of ArrangeHorizontal: the same gap-and-drop-index logic, applied along Y
        /// with full-width slots.
        /// </summary>
        private Size ArrangeVertical(Size finalSize)
        {
            // Starts at the vertical scroll offset, which is also never positive.
            var offsetBy = new Point(0, _offset.Y);

            if (IsDragging == false)
            {
                foreach (FrameworkElement element in VisibleChildren)
                {
                    Size childSize = new Size(finalSize.Width, GetHeightOfChild(element));

                    element.Arrange(new Rect(offsetBy, childSize));
                    CacheChildLocation(element, new Point(FactorInHorizontalAlignment(element.HorizontalAlignment, finalSize.Width, element.DesiredSize.Width), offsetBy.Y));
                    offsetBy.Y += GetHeightOfChild(element);
                }
            }
            else
            {
                // Only the height of the dragged tab matters for the gap. The width is used just
                // for the bottom-right corner, which the downward test uses only for its Y value.
                double childWidth = _dragDropTab.DesiredSize.Width;
                double childHeight = GetHeightOfChild(_dragDropTab);

                // Left upper point on screen where tab being dragged is supposed to be
                Point expectedTopLeft = GetExpectedTopLeftOfTabBeingDragged();
                // The dragged tab stays in the column; only its Y follows the pointer.
                expectedTopLeft.X = 0;

                // right lower point on screen where tab being dragged is supposed to be
                Point expectedBottomRight = new Point(expectedTopLeft.X + childWidth, expectedTopLeft.Y + childHeight);

                bool addedInMoreDraggedPosition = false; // bool to record for the drop position.
                int currentVisibleChildIndex = 0; // index for drop position increments

                foreach (FrameworkElement element in VisibleChildren)
                {
                    if (element != _dragDropTab)
                    {
                        // Mirrors the horizontal case: a downward drag keeps a tab above the gap
                        // while the dragged tab's bottom is below this tab's midpoint plus one
                        // dragged-tab height.
                        double top = offsetBy.Y + GetHeightOfChild(element) * 0.5; // vertical midpoint of the non-dragged tab

                        // A negative Y offset means the pointer is above the press point, adjusted
                        // for scrolling.
                        if (_dragOffsetY < 0) // dragging upwards
                        {
                            if (addedInMoreDraggedPosition || top < expectedTopLeft.Y)
                            {
                                Size childSize = new Size(finalSize.Width, GetHeightOfChild(element));
                                element.Arrange(new Rect(offsetBy, childSize));
                                CacheChildLocation(element, new Point(FactorInHorizontalAlignment(element.HorizontalAlignment, finalSize.Width, element.DesiredSize.Width), offsetBy.Y));
                                offsetBy.Y += GetHeightOfChild(element);
                            }
                            else
                            {
                                offsetBy.Y += GetHeightOfChild(_dragDropTab);
                                Size childSize = new Size(finalSize.Width, GetHeightOfChild(element));
                                element.Arrange(new Rect(offsetBy, childSize));
                                CacheChildLocation(element, new Point(FactorInHorizontalAlignment(element.HorizontalAlignment, finalSize.Width, element.DesiredSize.Width), offsetBy.Y));
                                offsetBy.Y += GetHeightOfChild(element);
                                _dropTabIndex = currentVisibleChildIndex;
                                addedInMoreDraggedPosition = true;
                            }
                        }
                        else  // dragging downwards
                        {
                            // Example: rows 30 high, with row 0 dragged down 40, so its bottom is
                            // at 70. Row 1's midpoint is 45 and 70 > 75 fails, so the gap opens
                            // before row 1 and the drop index is 0.
                            if (addedInMoreDraggedPosition || expectedBottomRight.Y > top + GetHeightOfChild(_dragDropTab))
                            {
                                Size childSize = new Size(finalSize.Width, GetHeightOfChild(element));
                                element.Arrange(new Rect(offsetBy, childSize));
                                CacheChildLocation(element, new Point(FactorInHorizontalAlignment(element.HorizontalAlignment, finalSize.Width, element.DesiredSize.Width), offsetBy.Y));
                                offsetBy.Y += GetHeightOfChild(element);
                            }
                            else
                            {
                                offsetBy.Y += GetHeightOfChild(_dragDropTab);
                                Size childSize = new Size(finalSize.Width, GetHeightOfChild(element));
                                element.Arrange(new Rect(offsetBy, childSize));
                                CacheChildLocation(element, new Point(FactorInHorizontalAlignment(element.HorizontalAlignment, finalSize.Width, element.DesiredSize.Width), offsetBy.Y));
                                offsetBy.Y += GetHeightOfChild(element);
                                _dropTabIndex = currentVisibleChildIndex;
                                addedInMoreDraggedPosition = true;
                            }
                        }
                        currentVisibleChildIndex++;
                    }
                }
                // With no gap placed, the dragged tab drops after all the others.
                if (addedInMoreDraggedPosition == false)
                {
                    offsetBy.Y += GetHeightOfChild(_dragDropTab);
                    _dropTabIndex = currentVisibleChildIndex;
                    addedInMoreDraggedPosition = true;
                }

                // The dragged row takes the full panel width at its pointer-driven Y.
                Size size = new Size(finalSize.Width, GetHeightOfChild(_dragDropTab));
                _dragDropTab.Arrange(new Rect(expectedTopLeft, size));
                CacheChildLocation(_dragDropTab, new Point(FactorInHorizontalAlignment(_dragDropTab.HorizontalAlignment, finalSize.Width, _dragDropTab.DesiredSize.Width), expectedTopLeft.Y));
            }
            // reasign the finalSize to make sure the tabcontrol does not measure too big. 
            finalSize.Height = Math.Min(offsetBy.Y, finalSize.Height);
            return finalSize;
        }

        /// <summary>
        /// Refreshes OverflowItems only when a whole tick interval has passed without an arrange
        /// and at least one arrange has happened since the last refresh. This keeps the collection
        /// from changing on every drag or scroll frame.
        /// </summary>
        private void _restTimer_Tick(object sender, EventArgs e)
        {
            // Both flags are needed: _ArrangedSinceLastTick being false shows layout is quiet, and
            // _EnsuredNeedsUpdating shows there is something new to sync.
            if (_ArrangedSinceLastTick == false && _EnsuredNeedsUpdating)
            {
                EnsureComponentTabControlOverflowItems();
                _EnsuredNeedsUpdating = false;
            }
            _ArrangedSinceLastTick = false;
        }

        /// <summary>
        /// Arranges along the strip's axis, forces a re-measure when children changed since the
        /// last pass, then recomputes which headers are fully in view. It marks the rest timer so
        /// the overflow collection follows once things settle.
        /// </summary>
        protected override Size ArrangeOverride(Size finalSize)
        {
            if (VisibleChildren.Count == 0)
                return finalSize;

            // Rebuilt from scratch on each pass, so cached points always match the current
            // arrangement.
            ClearChildLocationCache();

            Size returnValue = this.IsTabStripHorizontal ? ArrangeHorizontal(finalSize) : ArrangeVertical(finalSize);

            // Adding or removing children can change every header's size, so a measure is forced
            // and run synchronously before the visibility check below.
            if (_visualChildrenJustChanged)
            {
                _visualChildrenJustChanged = false;
                this.InvalidateMeasure();
                this.UpdateLayout();
            }

            // The fully-in-view list feeds overflow syncing, MakeVisible and the wheel and page
            // scrolling.
            EnsureElementsEntirelyInViewport();

            // The rest timer ticks even while a tab is being dragged, so these flags hold back the
            // overflow refresh until arranging stops.
            _ArrangedSinceLastTick = true;
            _EnsuredNeedsUpdating = true; // the rest timer will call even while we are dragging a tab, hence the need for a bool.
            return returnValue;
        }

        /// <summary>
        /// Size a child is laid out with. In Stretch mode on a top or bottom strip it is the size
        /// chosen during measure, which must already hold an entry for this child. Otherwise it is
        /// the child's DesiredSize.
        /// </summary>
        protected Size GetElementSize(UIElement child)
        {
            // Only Stretch with Top or Bottom docking reads _finalSizes; in every other case the
            // child's own desired size is used.
            if (this.HeaderLayoutMode == HeaderLayoutMode.Stretch
                && (TabStripPlacement != Dock.Left && TabStripPlacement != Dock.Right))
                if (child is FrameworkElement)
                    return _finalSizes[child as FrameworkElement];
            return child.DesiredSize;
        }

        #endregion       

        #region Validating ArrangeOverride/EnsureElementsEntirelyInViewport

        /// <summary>
        /// Walks the children in layout order from the origin, ignoring any drag. Each child is
        /// kept when both its top-left and bottom-right corners, shifted by the scroll offset, fall
        /// inside the viewport.
        /// </summary>
        private void EnsureElementsEntirelyInViewport()
        {
            ElementsEntirelyInViewport.Clear();
            if (IsTabStripHorizontal)
            {
                // Example: offset -100, viewport 400, tabs 100 wide. Tab 0 covers -100 to 0, which
                // is outside. Tabs 1 to 4 cover 0 to 400, which is inside because the edges are
                // inclusive. Tab 5 covers 400 to 500, which is outside.
                Point current = new Point();
                foreach (FrameworkElement element in VisibleChildren)
                {
                    // Width comes from GetWidthOfChild, so it matches the arranged width; height
                    // uses the desired height.
                    if (IsEntirelyInViewport(current, new Size(GetWidthOfChild(element), element.DesiredSize.Height)))
                        ElementsEntirelyInViewport.Add(element);
                    current.X += GetWidthOfChild(element);
                }
            }
            else
            {
                Point current = new Point();
                foreach (FrameworkElement element in VisibleChildren)
                {
                    if (IsEntirelyInViewport(current, element.DesiredSize))
                        ElementsEntirelyInViewport.Add(element);
                    current.Y += element.DesiredSize.Height;
                }
            }
        }

        /// <summary>
        /// Makes OverflowItems equal the visible children that are not entirely in the viewport. It
        /// removes entries that no longer belong and appends new ones, so existing entries keep
        /// their relative order.
        /// </summary>
        protected void EnsureComponentTabControlOverflowItems()
        {
            ComponentTabControl tabControl = TemplateParent;
            // copy the whole VisibleChildren
            // remove all elements that are entirely in viewport.
            // remove all copied visualChildren from the OverflowItems collection.
            // add remain to the OverflowItems collection.

            List<object> vcCopy = new List<object>();
            // The copy starts as every visible child, and the fully visible ones are then removed,
            // leaving only headers that are partly or wholly outside.
            if (VisibleChildren.Count > 0)
            {
                VisibleChildren.ForEach(c => vcCopy.Add(c));
            }
            if (ElementsEntirelyInViewport.Count > 0)
            {
                ElementsEntirelyInViewport.ForEach(c => vcCopy.Remove(c));
            }

            // Drops overflow entries that are no longer clipped. Each removal is paired with i--,
            // so the next item, which slides into slot i, is not skipped.
            for (int i = 0; i < OverflowItems.Count; i++)
            {
                object element = this.OverflowItems[i];
                if (!vcCopy.Contains(element))
                {
                    i--;
                    this.OverflowItems.Remove(element);
                }
            }

            // Appends newly clipped headers at the end; Contains keeps an element from being added
            // twice.
            foreach (object element in vcCopy)
            {
                if (!OverflowItems.Contains(element))
                {
                    OverflowItems.Add(element);
                }
            }
        }

        /// <summary>
        /// True only when both opposite corners are in the viewport; along the strip axis this
        /// means the whole span fits.
        /// </summary>
        private bool IsEntirelyInViewport(Point p, Size s)
        {
            bool returnValue;
            var second = new Point(p.X + s.Width, p.Y + s.Height);
            returnValue = IsPointInViewport(p);
            returnValue &= IsPointInViewport(second);
            return returnValue;
        }

        /// <summary>
        /// Shifts the point by the scroll offset, then checks it against the viewport with
        /// inclusive bounds on all four sides.
        /// </summary>
        private bool IsPointInViewport(Point p)
        {
            Point tp = TranslatePointToViewport(p);
            return (tp.X >= 0 && tp.X <= _viewport.Width) && (tp.Y >= 0 && tp.Y <= _viewport.Height);
        }

        /// <summary>
        /// Adds the offset because content is drawn shifted by it. A layout X of 250 with an offset
        /// of -100 appears at 150.
        /// </summary>
        private Point TranslatePointToViewport(Point p)
        {
            return new Point(p.X + _offset.X, p.Y + _offset.Y);
        }

        /// <summary>
        /// Re-applies the current offsets through the clamping setters, so a shrinking extent or a
        /// growing viewport pulls the offset back. For example, -300 becomes -100 when the viewport
        /// minus the extent is -100.
        /// </summary>
        private void ValidateViewPort()
        {
            SetHorizontalOffset(this.HorizontalOffset);
            SetVerticalOffset(this.VerticalOffset);
            this.InvalidateMeasure();
        }

        #endregion

        #region Methods: Panel

        /// <summary>
        /// Only raises a flag; the expensive re-measure waits for the next ArrangeOverride.
        /// </summary>
        protected override void OnVisualChildrenChanged(DependencyObject visualAdded, DependencyObject visualRemoved)
        {
            base.OnVisualChildrenChanged(visualAdded, visualRemoved);
            _visualChildrenJustChanged = true;
        }

        #endregion

        #region Events: Panel

        /// <summary>
        /// Derived from the dragged tab, so it becomes false as soon as DropTab clears that field,
        /// even before _isDragging is reset.
        /// </summary>
        private bool IsDragging
        {
            get { return _dragDropTab != null; }
        }

        /// <summary>
        /// Records the press on every preview mouse-down, even outside a tab, so that a later move
        /// can decide whether to start a drag.
        /// </summary>
        protected override void OnPreviewMouseDown(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseDown(e);

            _downPoint = e.GetPosition(this);

            // The pressed tab is the first visible child reporting the mouse over it; when that
            // child is not a TabItem, or none qualifies, the pressed tab is null and no drag can
            // start.
            _downTab = this.VisibleChildren
                .Where(c => c.IsMouseOver)
                .FirstOrDefault() as TabItem;
        }

        /// <summary>
        /// Straight-line distance between the two points, used for the start-drag threshold.
        /// </summary>
        private static double GetDistance(Point p, Point q)
        {
            double pDx = p.X - q.X;
            double pDy = p.Y - q.Y;
            return Math.Sqrt(pDx * pDx + pDy * pDy);
        }

        /// <summary>
        /// Starts a drag once the left button is held and the pointer has moved strictly more than
        /// StartDragDistance from the press point.
        /// </summary>
        protected override void OnPreviewMouseMove(MouseEventArgs e)
        {
            base.OnPreviewMouseMove(e);

            // Without a recorded press on a tab there is nothing to drag.
            if (_downPoint.HasValue == false || _downTab == null) return;

            Point currentPoint = e.GetPosition(this);
            Point startPoint = _downPoint.Value;
            double distance = GetDistance(currentPoint, startPoint);

            // Example with the default of 10: a move of (6, 8) is exactly 10 and does not start a
            // drag, while (6, 9) is about 10.8 and does.
            if (_isDragging == false &&
                distance > this.StartDragDistance &&
                Mouse.PrimaryDevice.LeftButton == MouseButtonState.Pressed && _downTab != null)
            {
                _dragDropTab = _downTab;
                _isDragging = true;
                _dragStartPoint = startPoint;
                // Subtracting the offset here folds the current scroll into later drag offsets, so
                // the dragged tab is arranged at its on-screen spot plus the pointer movement.
                _dragStartPoint.X -= _offset.X;
                _dragStartPoint.Y -= _offset.Y;
                SetIsChildBeingDragged(true);
                // After this point the tab's own mouse and key events drive the drag; every
                // handler is detached again in DropTab.
                _dragDropTab.MouseMove += new MouseEventHandler(_dragDropTab_MouseMove);
                _dragDropTab.MouseUp += new MouseButtonEventHandler(_dragDropTab_MouseUp);
                _dragDropTab.KeyDown += new KeyEventHandler(_dragDropTab_KeyDown);
                // Capturing the mouse on the tab keeps move and release events coming even when
                // the pointer leaves the tab or the panel.
                Mouse.Capture(_dragDropTab);

                // Marking the starting move handled stops it from routing further as an ordinary
                // move.
                e.Handled = true;
            }
        }

        /// <summary>
        /// Any key press while the tab has the drag ends the drag at the current drop slot.
        /// </summary>
        void _dragDropTab_KeyDown(object sender, KeyEventArgs e)
        {
            DropTab();
        }

        private void _dragDropTab_MouseUp(object sender, MouseButtonEventArgs e)
        {
            DropTab();
        }

        /// <summary>
        /// Ends a drag: it detaches the handlers, releases capture, raises TabMoved when the slot
        /// changed, reselects the item, and resets all drag and press state. It also runs with no
        /// active drag, and then only resets state.
        /// </summary>
        private void DropTab()
        {
            if (_dragDropTab != null)
            {
                _dragDropTab.MouseMove -= new MouseEventHandler(_dragDropTab_MouseMove);
                _dragDropTab.MouseUp -= new MouseButtonEventHandler(_dragDropTab_MouseUp);
                _dragDropTab.KeyDown -= new KeyEventHandler(_dragDropTab_KeyDown);
                _dragDropTab.ReleaseMouseCapture();
                // Selection is cleared before the move is raised and set back to the dragged item
                // afterwards, so the item ends up selected wherever TabMoved handlers move it.
                TemplateParent.SelectedIndex = -1;
                object dragDropItem = TemplateParent.ItemContainerGenerator.ItemFromContainer(_dragDropTab);
                int originalDropTabIndex = TemplateParent.Items.IndexOf(dragDropItem);

                // Compares the slot chosen while arranging with the item's index in the control's
                // Items; a move is raised only when a slot was chosen and it differs.
                if (_dropTabIndex != originalDropTabIndex && _dropTabIndex >= 0)
                {
                    // These are captured while the drag offsets still hold their last values, so
                    // the stored point is the dragged tab's last arranged position.
                    _addedBecauseOfMove = true;
                    _droppedTabPoint = GetExpectedTopLeftOfTabBeingDragged();
                    _droppedTabSize = _dragDropTab.DesiredSize;
                    Object item = TemplateParent.ItemContainerGenerator.ItemFromContainer(_dragDropTab);
                    // The TabMoved event only reports the move; it passes the original index, the
                    // drop slot and the item.
                    this.RaiseTabMovedEvent(originalDropTabIndex, _dropTabIndex, item);
                }

                // Reselecting by item rather than by index keeps the selection on the dragged tab
                // even if its index has changed.
                TemplateParent.SelectedItem = dragDropItem;
            }

            // Resetting the press state here also cancels a pending press, which is why an offset
            // change made without a drag calls DropTab.
            _dragDropTab = null;
            _dropTabIndex = -1;
            _dragOffsetX = 0;
            _dragOffsetY = 0;
            _downTab = null;
            _downPoint = null;
            UpdateIsEdgeScrolling(false, false, false, false);

            // When animated, AnimationEnded later brings IsChildBeingDragged in line with the drag
            // state.
            if (!IsAnimated)
                SetIsChildBeingDragged(false);

            _isDragging = false;
        }

        /// <summary>
        /// Tracks the pointer during a drag: it recomputes the drag offset, re-arranges
        /// synchronously when the offset changed, and updates the edge-scrolling flags from where
        /// the pointer is.
        /// </summary>
        private void _dragDropTab_MouseMove(object sender, MouseEventArgs e)
        {
            _dragCurrentPoint = e.GetPosition(this);

            double oldOffsetX = _dragOffsetX;
            double oldOffsetY = _dragOffsetY;

            // The offset is measured from the offset-adjusted start point, so it already includes
            // the scroll offset captured at drag start.
            _dragOffsetX = _dragCurrentPoint.X - _dragStartPoint.X;
            _dragOffsetY = _dragCurrentPoint.Y - _dragStartPoint.Y;

            // Re-arranging only on a real change avoids layout passes for repeated events at the
            // same position.
            if (_dragOffsetX != oldOffsetX || _dragOffsetY != oldOffsetY)
            {
                this.InvalidateArrange();
                this.UpdateLayout();
            }

            Point newP = _dragCurrentPoint;

            if (this.IsTabStripHorizontal)
            {
                // Example with the default 20-unit edges and a 400-wide viewport: X at or below 20
                // scrolls left, X at or above 380 scrolls right, and anything between stops
                // scrolling.
                if (newP.X <= this.EdgeScrollThickness.Left)
                    UpdateIsEdgeScrolling(true, false, false, false);
                else if (newP.X >= this._viewport.Width - this.EdgeScrollThickness.Right)
                    UpdateIsEdgeScrolling(false, false, true, false);
                else
                    UpdateIsEdgeScrolling(false, false, false, false);
            }
            else
            {
                // Vertical strips use the top and bottom thickness against the viewport height in
                // the same way.
                if (newP.Y <= this.EdgeScrollThickness.Top)
                    UpdateIsEdgeScrolling(false, true, false, false);
                else if (newP.Y >= this._viewport.Height - this.EdgeScrollThickness.Bottom)
                    UpdateIsEdgeScrolling(false, false, false, true);
                else
                    UpdateIsEdgeScrolling(false, false, false, false);
            }
        }

        /// <summary>
        /// Sets all four edge flags together and enables the feedback timer while any of them is
        /// true.
        /// </summary>
        private void UpdateIsEdgeScrolling(bool left, bool top, bool right, bool bottom)
        {
            SetIsLeftEdgeScrolling(left);
            SetIsTopEdgeScrolling(top);
            SetIsRightEdgeScrolling(right);
            SetIsBottomEdgeScrolling(bottom);
            bool update = _feedbackTimer.IsEnabled != left || top || right || bottom;
            // The timer runs only while some edge is active, so GiveFeedbackInternal scrolls only
            // during edge scrolling.
            _feedbackTimer.IsEnabled = left || top || right || bottom;
            if (update)
            {
                this.InvalidateArrange();
                this.UpdateLayout();
            }
        }

        /// <summary>
        /// Timer Tick handler, which only forwards to the feedback routine.
        /// </summary>
        private void OnFeedback(object sender, EventArgs e)
        {
            GiveFeedbackInternal();
        }

        /// <summary>
        /// Checks a point that is already in viewport coordinates against the viewport, with
        /// inclusive edges.
        /// </summary>
        private bool IsViewportRelativePointInViewport(Point p)
        {
            return (p.X >= 0 && p.X <= _viewport.Width) && (p.Y >= 0 && p.Y <= _viewport.Height);
        }

        /// <summary>
        /// Scrolls one DragScrollSpeed step toward the active edge, then re-arranges at once so the
        /// dragged tab and the gap follow the new offset.
        /// </summary>
        private void GiveFeedbackInternal()
        {
            // Only one direction is stepped per tick, in the order left, top, right, bottom.
            if (IsLeftEdgeScrolling)
                LineLeft();
            else if (IsTopEdgeScrolling)
                LineUp();
            else if (IsRightEdgeScrolling)
                LineRight();
            else if (IsBottomEdgeScrolling)
                LineDown();

            // Synchronous layout keeps the arranged positions in step with each 20 ms scroll step.
            this.InvalidateArrange();
            this.UpdateLayout();
        }

        #endregion

        #region IScrollInfo

        bool _canHorizontallyScroll;
        bool _canVerticallyScroll;
        ScrollViewer _scrollOwner;
        /// <summary>
        /// Scroll position as a content shift: each component is never positive, and content is
        /// drawn at its layout position plus this value.
        /// </summary>
        Vector _offset;
        /// <summary>
        /// Total header size from the last measure, which bounds how far the offsets can go.
        /// </summary>
        Size _extent;
        /// <summary>
        /// Available size from the last measure; it is used for the offset clamps, the visibility
        /// tests and the edge zones.
        /// </summary>
        Size _viewport;

        private const double LineSize = 16;
        private const double WheelSize = 48;

        public bool CanHorizontallyScroll
        {
            get { return _canHorizontallyScroll; }
            set { _canHorizontallyScroll = value; }
        }

        public bool CanVerticallyScroll
        {
            get { return _canVerticallyScroll; }
            set { _canVerticallyScroll = value; }
        }

        public double ExtentHeight
        {
            get { return _extent.Height; }
        }

        public double ExtentWidth
        {
            get { return _extent.Width; }
        }

        public double HorizontalOffset
        {
            get { return _offset.X; }
        }

        /// <summary>
        /// Lowers the vertical offset by DragScrollSpeed, which shifts content up to show later
        /// rows; the setter clamps it.
        /// </summary>
        public void LineDown()
        {
            SetVerticalOffset(this.VerticalOffset - this.DragScrollSpeed);
        }

        /// <summary>
        /// Raising the offset toward 0 shifts content right and shows earlier tabs; LineRight does
        /// the opposite.
        /// </summary>
        public void LineLeft()
        {
            SetHorizontalOffset(this.HorizontalOffset + this.DragScrollSpeed);
        }

        public void LineRight()
        {
            SetHorizontalOffset(this.HorizontalOffset - this.DragScrollSpeed);
        }

        public void LineUp()
        {
            SetVerticalOffset(this.VerticalOffset + this.DragScrollSpeed);
        }

        /// <summary>
        /// Turns a layout position into an offset by negating it, so that position lands at the
        /// viewport's top-left corner before clamping.
        /// </summary>
        private void MakeVisible(Point point)
        {
            SetHorizontalOffset(point.X * -1);
            SetVerticalOffset(point.Y * -1);
        }

        /// <summary>
        /// Scrolls so the element's far edge lines up with the end of the viewport, using the
        /// positions cached by the last arrange.
        /// </summary>
        protected void MakeVisibleAtEnd(FrameworkElement element)
        {
            // Uses the position cached during the last arrange. If the element was not arranged,
            // this is (-1, -1) before the axis coordinate is adjusted.
            Point top = TranslateChildToPanelUsingCachedPoints(element);
            // Example: cached X of 800 with an offset of -100 gives a layout X of 900. For width
            // 100 and viewport 400, 900 + 100 - 400 = 600, so the offset becomes -600 and the tab
            // ends exactly at 400.
            if (IsTabStripHorizontal)
            {
                // Shifts the element's layout position back by viewport width minus its width.
                // After negation this makes its right edge land at the viewport's end.
                top.X = top.X - this._offset.X + element.DesiredSize.Width - this._viewport.Width;
            }
            else
            {
                top.Y = top.Y - this._offset.Y + element.DesiredSize.Height - this._viewport.Height;
            }
            MakeVisible(top);
        }

        /// <summary>
        /// Sums the desired widths of the children before the element; an element that is not found
        /// gives (0, 0).
        /// </summary>
        protected Point GetTopLeftOfElementByWhereItShouldBeIfHorizontal(FrameworkElement element)
        {
            Point top = new Point();
            int index = VisibleChildren.IndexOf(element);
            for (int i = 0; i < index; i++)
            {
                top.X += VisibleChildren[i].DesiredSize.Width;
            }
            return top;
        }

        protected Point GetTopLeftOfElementByWhereItShouldBeIfVertical(FrameworkElement element)
        {
            Point top = new Point();
            int index = VisibleChildren.IndexOf(element);
            for (int i = 0; i < index; i++)
            {
                top.Y += VisibleChildren[i].DesiredSize.Height;
            }

            return top;
        }

        /// <summary>
        /// True only when both elements are visible children, they differ, and element2 comes after
        /// element1.
        /// </summary>
        private bool IsAfter(FrameworkElement element1, FrameworkElement element2)
        {
            int firstIndex = VisibleChildren.IndexOf(element1);
            int secondIndex = VisibleChildren.IndexOf(element2);
            if (firstIndex < 0 || secondIndex < 0 || firstIndex == secondIndex)
                return false;

            return secondIndex > firstIndex;
        }

        /// <summary>
        /// IScrollInfo entry point: it scrolls so a visible child that is not fully shown gets its
        /// top-left at the viewport origin, and it always returns the rectangle unchanged.
        /// </summary>
        public System.Windows.Rect MakeVisible(System.Windows.Media.Visual visual, System.Windows.Rect rectangle)
        {
            if (!(visual is FrameworkElement))
                return rectangle;

            // Headers that are already fully shown do not scroll, which keeps the view steady when
            // a visible tab is selected.
            if (ElementsEntirelyInViewport.Contains(visual))
                return rectangle;

            if (!VisibleChildren.Contains(visual as FrameworkElement))
                return rectangle;

            // Positions come from desired sizes, not from the stretched sizes, and are negated
            // into offsets by MakeVisible.
            if (IsTabStripHorizontal)
            {
                Point visible = GetTopLeftOfElementByWhereItShouldBeIfHorizontal(visual as FrameworkElement);
                MakeVisible(visible);
            }
            else
            {
                Point visible = GetTopLeftOfElementByWhereItShouldBeIfVertical(visual as FrameworkElement);
                MakeVisible(visible);
            }
            this.InvalidateArrange();
            this.UpdateLayout();
            return rectangle;
        }

        /// <summary>
        /// Same inclusive viewport test as IsPointInViewport, written with the offset applied
        /// inline.
        /// </summary>
        private bool IsPointInViewPort(Point p)
        {
            var a = (p.X + _offset.X) <= _viewport.Width && (p.X + _offset.X) >= 0;
            var b = (p.Y + _offset.Y) <= _viewport.Height && (p.Y + _offset.Y) >= 0;
            return (a && b);
        }

        /// <summary>
        /// Filled by EnsureElementsEntirelyInViewport after each arrange, in layout order.
        /// </summary>
        protected List<FrameworkElement> ElementsEntirelyInViewport { get; private set; }

        /// <summary>
        /// Null when no header is fully shown, so wheel scrolling does nothing in that state.
        /// </summary>
        private FrameworkElement LastElementEntirelyInViewport
        {
            get
            {
                if (ElementsEntirelyInViewport == null || ElementsEntirelyInViewport.Count == 0)
                    return null;
                return ElementsEntirelyInViewport.Last();
            }
        }

        private FrameworkElement FirstElementEntirelyInViewport
        {
            get
            {
                if (ElementsEntirelyInViewport == null)
                    return null;
                return ElementsEntirelyInViewport.First();
            }
        }

        /// <summary>
        /// Steps forward by one header: it scrolls by the width or height of the header after the
        /// last fully shown one. When the last header is already fully shown it calls BringIntoView
        /// on it.
        /// </summary>
        public void MouseWheelDown()
        {
            if (this.IsTabStripHorizontal)
            {
                if (this.LastElementEntirelyInViewport != null && this.VisibleChildren != null)
                {
                    int index = this.VisibleChildren.IndexOf(this.LastElementEntirelyInViewport);
                    if (index >= 0)
                    {
                        // At the end of the list there is no next header to step by.
                        if (index == VisibleChildren.Count - 1)
                            this.VisibleChildren.Last().BringIntoView();
                        else
                            ScrollRightOneElement(this.VisibleChildren[index + 1]);
                    }
                }
            }
            else
            {
                if (this.LastElementEntirelyInViewport != null && this.VisibleChildren != null)
                {
                    int index = this.VisibleChildren.IndexOf(this.LastElementEntirelyInViewport);
                    if (index >= 0)
                    {
                        if (index == VisibleChildren.Count - 1)
                            this.VisibleChildren.Last().BringIntoView();
                        else
                            ScrollDownOneElement(this.VisibleChildren[index + 1]);
                    }
                }
            }
        }

        /// <summary>
        /// Horizontal wheel and page directions reuse the vertical wheel methods, so a step is
        /// always one header.
        /// </summary>
        public void MouseWheelLeft()
        {
            MouseWheelDown();
        }

        public void MouseWheelRight()
        {
            MouseWheelUp();
        }

        /// <summary>
        /// Steps back by one header relative to the last fully shown header, scrolling by the size
        /// of the header before it; at index 0 it calls BringIntoView on the first header.
        /// </summary>
        public void MouseWheelUp()
        {
            if (this.IsTabStripHorizontal)
            {
                if (this.LastElementEntirelyInViewport != null && this.VisibleChildren != null)
                {
                    int index = this.VisibleChildren.IndexOf(this.LastElementEntirelyInViewport);
                    if (index >= 0)
                    {
                        // With nothing before the last fully shown header there is no header to
                        // step by.
                        if (index == 0)
                            this.VisibleChildren.First().BringIntoView();
                        else
                            ScrollLeftOneElement(this.VisibleChildren[index - 1]);
                    }
                }
            }
            else
            {
                if (this.LastElementEntirelyInViewport != null && this.VisibleChildren != null)
                {
                    int index = this.VisibleChildren.IndexOf(this.LastElementEntirelyInViewport);
                    if (index >= 0)
                    {
                        if (index == 0)
                            this.VisibleChildren.First().BringIntoView();
                        else
                            ScrollUpOneElement(this.VisibleChildren[index - 1]);
                    }
                }
            }
        }

        /// <summary>
        /// Lowers the offset by the element's desired width, moving content left by exactly one
        /// header.
        /// </summary>
        private void ScrollRightOneElement(FrameworkElement element)
        {
            SetHorizontalOffset(HorizontalOffset - element.DesiredSize.Width);
        }

        private void ScrollLeftOneElement(FrameworkElement element)
        {
            SetHorizontalOffset(HorizontalOffset + element.DesiredSize.Width);
        }

        private void ScrollUpOneElement(FrameworkElement element)
        {
            SetVerticalOffset(VerticalOffset + element.DesiredSize.Height);
        }

        private void ScrollDownOneElement(FrameworkElement element)
        {
            SetVerticalOffset(VerticalOffset - element.DesiredSize.Height);
        }

        /// <summary>
        /// A page is one header here, the same as a wheel step.
        /// </summary>
        public void PageDown()
        {
            MouseWheelDown();
        }

        public void PageLeft()
        {
            MouseWheelLeft();
        }

        public void PageRight()
        {
            MouseWheelRight();
        }

        public void PageUp()
        {
            MouseWheelUp();
        }

        public ScrollViewer ScrollOwner
        {
            get { return _scrollOwner; }
            set { _scrollOwner = value; }
        }

        /// <summary>
        /// Clamps the offset into the range from ViewportWidth - ExtentWidth up to 0, and applies
        /// it only when it changes. A change also ends any pending press through DropTab unless a
        /// drag is active.
        /// </summary>
        public void SetHorizontalOffset(double offset)
        {
            // Example: viewport 400 and extent 1000 allow -600 to 0, so -700 becomes -600 and 20
            // becomes 0. When the extent fits, the lower bound is positive and the result is 0.
            offset = Math.Min(0, Math.Max(offset, ViewportWidth - ExtentWidth));
            if (offset != _offset.X)
            {
                // During edge scrolling the drag survives the offset change; otherwise a pending
                // press is cancelled.
                if (!_isDragging)
                    DropTab();
                _offset.X = offset;
                this.InvalidateArrange();
            }
            // Prompts command-bound controls to re-query whether they can execute, since the
            // scroll position may have changed.
            CommandManager.InvalidateRequerySuggested();
        }

        public void SetVerticalOffset(double offset)
        {
            // Vertical counterpart with the same clamp: the offset stays between ViewportHeight -
            // ExtentHeight and 0.
            offset = Math.Min(0, Math.Max(this.ViewportHeight - this.ExtentHeight, offset));
            if (offset != _offset.Y)
            {
                if (!_isDragging)
                    DropTab();
                _offset.Y = offset;
                this.InvalidateArrange();
            }
            CommandManager.InvalidateRequerySuggested();
        }

        /// <summary>
        /// Reports the stored offset, which is never positive; it is not converted into a positive
        /// scroll distance.
        /// </summary>
        public double VerticalOffset
        {
            get { return _offset.Y; }
        }

        public double ViewportHeight
        {
            get { return _viewport.Height; }
        }

        public double ViewportWidth
        {
            get { return _viewport.Width; }
        }

        #endregion
    }
}
