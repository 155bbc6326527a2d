/*
 * Animates the layout of tabs in a tab strip. On every arrange pass it stores each visible child's
 * target position and size as override values. It then checks whether any fully visible child's
 * animated current position or size still differs from its target, and calls AnimationBase.Arrange
 * with the elapsed time and the FractionDistanceAnimator. A render-priority DispatcherTimer keeps
 * the loop going: each tick only invalidates arrange, and each arrange turns the timer on or off.
 * OnVisualChildrenChanged gives each newly added tab a start position and size, so the tab grows
 * in from the end of the strip or from a drop point, while a child removed and re-added straight
 * away is left alone.
 */
namespace BelreVo.Platform.Presentation
{
    using System;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Threading;

    using BelreVo.Platform.Presentation.Animators;

    /// <summary>
    /// A <see cref="ComponentTabPanel"/> that is aware of its place in the
    /// animation coordinator framework.
    /// </summary>
    /// <remarks>
    /// The <see cref="AnimatedComponentTabPanel"/> class has been created so that an animation 
    /// coordinator can reposition its contained elements based upon newly inserted or removed 
    /// elements. The reason there is a special class is because the code needs access to protected 
    /// methods, e.g., <see cref="FrameworkElement.ArrangeOverride"/>.
    /// </remarks>
    public class AnimatedComponentTabPanel : 
        ComponentTabPanel
    {
        /// <summary>
        /// Identifies the FractionPerTick dependency property.
        /// </summary>
        public static readonly DependencyProperty FractionPerTickProperty =
            DependencyProperty.Register(
            "FractionPerTick",
            typeof(double),
            typeof(AnimatedComponentTabPanel),
            new FrameworkPropertyMetadata(
            0.15,
            OnFractionPerTickChanged,
            CoerceFractionPerTick));

        /// <summary>
        /// Identifies the MillisecondsPerTick dependency property.
        /// </summary>
        public static readonly DependencyProperty MillisecondsPerTickProperty =
            DependencyProperty.Register(
            "MillisecondsPerTick",
            typeof(int),
            typeof(AnimatedComponentTabPanel),
            new FrameworkPropertyMetadata(
            250,
            OnMillisecondsPerTickChanged,
            CoerceMillisecondsPerTick));

        /// <summary>
        /// Backing field for the animationTimer property. OnUnloaded sets it back to null, and the
        /// next read of the property builds a new timer.
        /// </summary>
        private DispatcherTimer _animationTimer;

        /// <summary>
        /// Interval passed to the constructor and reused whenever the timer is rebuilt.
        /// MillisecondsPerTick changes reach only the live timer and are not stored here, so a
        /// rebuilt timer goes back to this interval.
        /// </summary>
        private TimeSpan _animationInterval;

        /// <summary>
        /// Most recent child removed from the visual tree. It is compared with the next added child
        /// so that a remove-then-re-add pair is not seeded as a new tab.
        /// </summary>
        private DependencyObject _previousRemoved;

        /// <summary>
        /// Chains to the other constructor with a 0.005 second (5 ms) tick, then hooks Unloaded and
        /// sets IsAnimated. Code that calls the two-argument constructor directly gets neither of
        /// these.
        /// </summary>
        public AnimatedComponentTabPanel()
            : this(new FractionDistanceAnimator(), TimeSpan.FromSeconds(0.005))
        {
            this.Unloaded += this.OnUnloaded;
            this.IsAnimated = true;
        }

        /// <summary>
        /// The timer is built before the animator is assigned. A new DispatcherTimer starts
        /// disabled and stays off until an arrange pass finds children still moving.
        /// </summary>
        public AnimatedComponentTabPanel(FractionDistanceAnimator animator, TimeSpan animationInterval)
        {
            this._animationInterval = animationInterval;
            this.InitializeAnimationTimer(animationInterval);
            this.Animator = animator;
        }

        /// <summary>
        /// Render priority runs ticks on this panel's dispatcher alongside layout and rendering.
        /// Assigning through the property stores the timer in the backing field, so the next two
        /// lines configure that same instance.
        /// </summary>
        private void InitializeAnimationTimer(TimeSpan animationInterval)
        {
            this.animationTimer = new DispatcherTimer(DispatcherPriority.Render, this.Dispatcher);
            this.animationTimer.Interval = animationInterval;
            this.animationTimer.Tick += this.AnimationTick;
        }

        /// <summary>
        /// Unhooks the tick handler and stops the timer before dropping it, so the discarded timer
        /// no longer invalidates this panel.
        /// </summary>
        private void OnUnloaded(object sender, RoutedEventArgs e)
        {
            if (this.animationTimer != null)
            {
                this.animationTimer.Tick -= this.AnimationTick;
                this.animationTimer.IsEnabled = false;
                this.animationTimer = null;
            }
        }

        /// <summary>
        /// All code reads the timer through this property, so any use after Unloaded silently
        /// recreates the timer with _animationInterval.
        /// </summary>
        private DispatcherTimer animationTimer
        {
            get
            {
                if (this._animationTimer == null)
                {
                    this.InitializeAnimationTimer(this._animationInterval);
                }

                return this._animationTimer;
            }
            set
            {
                this._animationTimer = value;
            }
        }

        /// <summary>
        /// Time of the previous arrange pass. Because it starts at MinValue, the first pass reports
        /// a very large elapsed time.
        /// </summary>
        private DateTime lastArrange = DateTime.MinValue;

        /// <summary>
        /// A tick does nothing but invalidate arrange. ArrangeOverride then steps the animation and
        /// decides whether the timer keeps running.
        /// </summary>
        private void AnimationTick(object sender, EventArgs e)
        {
            this.InvalidateArrange();
        }

        /// <summary>
        /// Receives FractionPerTick changes and is passed to AnimationBase.Arrange on every arrange
        /// pass.
        /// </summary>
        public FractionDistanceAnimator Animator
        {
            get;
            set;
        }

        public double FractionPerTick
        {
            get
            {
                return (double)this.GetValue(FractionPerTickProperty);
            }

            set
            {
                this.SetValue(FractionPerTickProperty, value);
            }
        }

        /// <summary>
        /// Forwards to the instance overload, reading the new value from the property itself rather
        /// than from e.NewValue.
        /// </summary>
        private static void OnFractionPerTickChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            AnimatedComponentTabPanel animatedComponentTabPanel = 
                (AnimatedComponentTabPanel)d;

            double oldFractionPerTick = (double)e.OldValue;
            double newFractionPerTick = animatedComponentTabPanel.FractionPerTick;

            animatedComponentTabPanel.OnFractionPerTickChanged(
                oldFractionPerTick, 
                newFractionPerTick);
        }

        /// <summary>
        /// Called when <see cref="FractionPerTickProperty"/> is changed on "d".  Overrides the default 
        /// implementation of OnFractionPerTickChanged to call custom animator code.
        /// </summary>
        /// <param name="oldFractionPerTick">Old value of the FractionPerTick property.</param>
        /// <param name="newFractionPerTick">New value of the FractionPerTick property.</param>
        protected virtual void OnFractionPerTickChanged(
            double oldFractionPerTick, 
            double newFractionPerTick)
        {
            // Property-changed callbacks fire only on changes, so the 0.15 default never reaches
            // the animator unless FractionPerTick is set.
            this.Animator.Fraction = newFractionPerTick;
        }

        /// <summary>
        /// Returns the value unchanged, so no range is imposed on the fraction.
        /// </summary>
        private static object CoerceFractionPerTick(DependencyObject d, object value)
        {
            AnimatedComponentTabPanel animatedComponentTabPanel = 
                (AnimatedComponentTabPanel)d;

            return (double)value;
        }

        public int MillisecondsPerTick
        {
            get
            {
                return (int)this.GetValue(MillisecondsPerTickProperty);
            }

            set
            {
                this.SetValue(MillisecondsPerTickProperty, value);
            }
        }

        /// <summary>
        /// Forwards to the instance overload with the old value and the property's current value.
        /// </summary>
        private static void OnMillisecondsPerTickChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            AnimatedComponentTabPanel animatedComponentTabPanel = 
                (AnimatedComponentTabPanel)d;

            int oldMillisecondsPerTick = (int)e.OldValue;
            int newMillisecondsPerTick = animatedComponentTabPanel.MillisecondsPerTick;

            animatedComponentTabPanel.OnMillisecondsPerTickChanged(
                oldMillisecondsPerTick, 
                newMillisecondsPerTick);
        }

        /// <summary>
        /// Called when <see cref="MillisecondsPerTickProperty"/> is changed on "d".  Overrides the default 
        /// implementation of OnMillisecondsPerTickChanged to call custom animator code.
        /// </summary>
        /// <param name="oldMillisecondsPerTick">Old value of the MillisecondsPerTick property.</param>
        /// <param name="newMillisecondsPerTick">New value of the MillisecondsPerTick property.</param>
        protected virtual void OnMillisecondsPerTickChanged(
            int oldMillisecondsPerTick, 
            int newMillisecondsPerTick)
        {
            // Only the live timer is updated. The 250 default never reaches the timer unless the
            // property is set, which leaves the 5 ms constructor interval in effect.
            this.animationTimer.Interval = TimeSpan.FromMilliseconds(newMillisecondsPerTick);
        }

        /// <summary>
        /// Returns the integer as given, with no range enforced.
        /// </summary>
        private static object CoerceMillisecondsPerTick(DependencyObject d, object value)
        {
            AnimatedComponentTabPanel animatedComponentTabPanel = 
                (AnimatedComponentTabPanel)d;

            return (int)value;
        }

        protected override Size ArrangeOverride(Size finalSize)
        {
            finalSize = base.ArrangeOverride(finalSize);

            // Maps each fully visible item to its generated container. If there are none, the
            // early return leaves the timer and IsAnimating exactly as they were.
            var viewportElements = ElementsEntirelyInViewport
                .Select(c => TemplateParent.ItemContainerGenerator.ContainerFromItem(c) as FrameworkElement)
                .ToList();

            if (viewportElements.Count == 0)
            {
                return finalSize;
            }

            // viewportStart is the child just before the first fully visible one, and viewportEnd
            // is the child just after the last. prevStart and nextEnd reach one child further out
            // on each side.
            int viewportStart = VisibleChildren.IndexOf(viewportElements.First()) - 1;
            int viewportEnd = VisibleChildren.IndexOf(viewportElements.Last()) + 1;

            int prevStart = viewportStart - 1;
            int nextEnd = viewportEnd + 1;

            // these +/- 1 are to handle the situation where an element gets removed and 
            // then quickly added back in

            if (viewportStart >= 0)
            {
                // A neighbour is added only when its index falls inside VisibleChildren. Leading
                // neighbours go to the front of the list, and trailing ones are inserted just
                // before the list's final entry.
                viewportElements.Insert(0, VisibleChildren[viewportStart]);
            }

            if (viewportEnd >= 0 && viewportEnd <= VisibleChildren.Count - 1)
            {
                viewportElements.Insert(viewportElements.Count - 1, VisibleChildren[viewportEnd]);
            }

            if (prevStart >= 0)
            {
                viewportElements.Insert(0, VisibleChildren[prevStart]);
            }

            if (nextEnd >= 0 && nextEnd <= VisibleChildren.Count - 1)
            {
                viewportElements.Insert(viewportElements.Count - 1, VisibleChildren[nextEnd]);
            }

            // Set when any fully visible child's animated position or size has not yet reached its
            // target.
            bool keepAnimating = false;

            foreach (UIElement uiElement in this.VisibleChildren)
            {
                // Null entries in VisibleChildren are skipped, so they are neither given targets
                // nor checked.
                if (uiElement == null)
                {
                    continue;
                }

                // Flags the child for override arrangement and stores its target: the position
                // comes from the cached translation points and the size from GetElementSize.
                uiElement.SetValue(AnimationBase.OverrideArrangeProperty, true);
                uiElement.SetValue(AnimationBase.OverridePositionProperty, this.TranslateChildToPanelUsingCachedPoints((FrameworkElement)uiElement));
                uiElement.SetValue(AnimationBase.OverrideSizeProperty, this.GetElementSize(uiElement));

                if (ElementsEntirelyInViewport.Contains(uiElement))
                {
                    // OverrideArrange was set to true just above, so these lines read back the
                    // target values just stored for this child.
                    Point arrangePosition = (bool)uiElement.GetValue(AnimationBase.OverrideArrangeProperty) ? 
                        (Point)uiElement.GetValue(AnimationBase.OverridePositionProperty) : 
                        uiElement.TranslatePoint(new Point(), this);
                    Size renderSize = (bool)uiElement.GetValue(AnimationBase.OverrideArrangeProperty) ? 
                        (Size)uiElement.GetValue(AnimationBase.OverrideSizeProperty) : 
                        uiElement.RenderSize;
                    Point currentPosition = (Point)uiElement.GetValue(AnimationBase.CurrentPositionProperty);
                    Size currentSize = (Size)uiElement.GetValue(AnimationBase.CurrentSizeProperty);

                    // If any of the four values is not nearly equal to its target, the timer keeps
                    // running for another tick.
                    if (!AnimationBase.IsNearlyEqual(currentPosition.X, arrangePosition.X) ||
                        !AnimationBase.IsNearlyEqual(currentPosition.Y, arrangePosition.Y) ||
                        !AnimationBase.IsNearlyEqual(currentSize.Width, renderSize.Width) ||
                        !AnimationBase.IsNearlyEqual(currentSize.Height, renderSize.Height))
                    {
                        keepAnimating = true;
                    }
                }
            }

            // Turning the timer off here is what ends the animation loop. IsAnimating always
            // mirrors the same flag.
            this.animationTimer.IsEnabled = keepAnimating;
            this.IsAnimating = keepAnimating;

            // Elapsed seconds drive the step. For example, if the last pass ran 20 ms ago, 0.02 is
            // passed in. The Max with 0 stops a backwards clock change from producing a negative
            // time.
            AnimationBase.Arrange(Math.Max(0, (DateTime.Now - this.lastArrange).TotalSeconds), 
                this, 
                this.VisibleChildren, 
                this.Animator);

            // Stamped after the step, so the next pass measures time from this moment.
            this.lastArrange = DateTime.Now;

            return finalSize;
        }

        protected override void OnVisualChildrenChanged(DependencyObject visualAdded, DependencyObject visualRemoved)
        {
            // The base handling runs first, and the start values of newly added tabs are seeded
            // afterwards.
            base.OnVisualChildrenChanged(visualAdded, visualRemoved);

            // Only the single most recent removal is remembered, and a later removal overwrites
            // it.
            if (visualRemoved != null)
            {
                this._previousRemoved = visualRemoved;
            }

            // an element that is removed and then added straight back in
            // is not animated
            if (visualAdded == this._previousRemoved)
            {
                // The re-added child keeps its existing CurrentPosition and CurrentSize, so it
                // carries on from where it was.
                this._previousRemoved = null;
                return;
            }

            // Only TabItem children are given a start state. Any other child keeps whatever
            // current values it already has.
            if (visualAdded is TabItem)
            {
                var animatedContentControl = (TabItem)visualAdded;

                Point position = new Point();

                Size size = new Size();

                // A tab added by a move starts at the dropped point along the strip's axis, with
                // the dropped size. Both nullable values must hold a value here, or .Value throws.
                // The flag is cleared so that only this one addition uses them.
                if (this._addedBecauseOfMove)
                {
                    if (IsTabStripHorizontal)
                    {
                        position.X = this._droppedTabPoint.Value.X;
                        position.Y = 0;

                        size = this._droppedTabSize.Value;
                    }
                    else
                    {
                        position.X = 0;
                        position.Y = this._droppedTabPoint.Value.Y;

                        size = this._droppedTabSize.Value;
                    }

                    this._addedBecauseOfMove = false;
                }
                else if (IsTabStripHorizontal)
                {
                    // In a horizontal strip, a new tab starts at the panel's desired right edge
                    // with zero width and the full render height, so it widens into place. A child
                    // that is not yet initialized uses a Y of 50 instead of the desired height.
                    position.X = DesiredSize.Width;
                    position.Y = !((FrameworkElement)visualAdded).IsInitialized ? 50 : DesiredSize.Height;

                    size.Width = 0;
                    size.Height = RenderSize.Height;
                }
                else
                {
                    // In a vertical strip, a new tab starts at the desired bottom edge with zero
                    // height and the full render width. A child that is not yet initialized uses
                    // an X of 150 instead.
                    position.X = !((FrameworkElement)visualAdded).IsInitialized ? 150 : DesiredSize.Width;
                    position.Y = DesiredSize.Height;

                    size.Width = RenderSize.Width;
                    size.Height = 0;
                }

                // These become the animation's start values. If the tab is fully visible, the next
                // arrange finds them away from the target and enables the timer.
                animatedContentControl.SetValue(AnimationBase.CurrentPositionProperty, position);
                animatedContentControl.SetValue(AnimationBase.CurrentSizeProperty, size);
            }
        }
    }
}
