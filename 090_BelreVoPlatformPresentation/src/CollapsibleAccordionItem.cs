/*
 * Makes an accordion item that, while its owning accordion is collapsed, opens as a flyout when
 * the pointer rests on it and closes when the pointer leaves. Selection goes through IsSelected,
 * whose change callback raises the Selected or Unselected routed event. Mouse enter and leave only
 * arm one of two 250 ms timers and cancel the other. The timer tick is what actually flips
 * IsSelected, and only if the owner is still collapsed at that moment. ResetFlyouts runs after
 * each template application: it deselects the item under a collapsed owner and stops both timers.
 */
using System;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Threading;

namespace BelreVo.Platform.Presentation
{
    public class CollapsibleAccordionItem : HeaderedContentControl
    {
        /// <summary>
        /// The <see cref="DependencyProperty"/> that represents
        /// whether an <see cref="CollapsibleAccordionItem"/> is selected.
        /// </summary>
        public static readonly DependencyProperty IsSelectedProperty =
            Selector.IsSelectedProperty.AddOwner(typeof(CollapsibleAccordionItem),
                new FrameworkPropertyMetadata(false,
                    FrameworkPropertyMetadataOptions.AffectsMeasure |
                    FrameworkPropertyMetadataOptions.AffectsParentArrange |
                    FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                    (d, e) => ((CollapsibleAccordionItem)d).OnIsSelectedChanged(e)));
        /// <summary>
        /// Gets or sets whether an <see cref="CollapsibleAccordionItem"/> is selected.
        /// </summary>
        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            set { SetValue(IsSelectedProperty, value); }
        }
        /// <summary>
        /// Runs on every actual value change. It maps true to a Selected event and false to an
        /// Unselected event, so a value set to what it already holds raises nothing.
        /// </summary>
        private void OnIsSelectedChanged(DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                OnSelected(new RoutedEventArgs(Selector.SelectedEvent));
            }
            else
            {
                OnUnselected(new RoutedEventArgs(Selector.UnselectedEvent));
            }
        }

        /// <summary>
        /// Occurs when an <see cref="CollapsibleAccordionItem"/> is selected.
        /// </summary>
        public event RoutedEventHandler Selected
        {
            add { AddHandler(SelectedEvent, value); }
            remove { RemoveHandler(SelectedEvent, value); }
        }
        /// <summary>
        /// Reuses Selector's routed event identity, so handlers attached through Selector.Selected
        /// on an ancestor also receive this item's event.
        /// </summary>
        public static readonly RoutedEvent SelectedEvent =
            Selector.SelectedEvent.AddOwner(typeof(CollapsibleAccordionItem));
        /// <summary>
        /// Raised when an <see cref="CollapsibleAccordionItem"/> is selected.
        /// </summary>
        /// <param name="e">The <see cref="RoutedEventArgs"/> that contains the event data.</param>
        protected virtual void OnSelected(RoutedEventArgs e)
        {
            RaiseEvent(e);
        }

        /// <summary>
        /// Occurs when an <see cref="CollapsibleAccordionItem"/> is unselected.
        /// </summary>
        public event RoutedEventHandler Unselected
        {
            add { AddHandler(UnselectedEvent, value); }
            remove { RemoveHandler(UnselectedEvent, value); }
        }
        public static readonly RoutedEvent UnselectedEvent =
            Selector.UnselectedEvent.AddOwner(typeof(CollapsibleAccordionItem));
        /// <summary>
        /// Raised when an <see cref="CollapsibleAccordionItem"/> is unselected.
        /// </summary>
        /// <param name="e">The <see cref="RoutedEventArgs"/> that contains the event data.</param>
        protected virtual void OnUnselected(RoutedEventArgs e)
        {
            RaiseEvent(e);
        }

        /// <summary>
        /// Resolves the items control that generated this item as its container, each time it is
        /// read. It yields null when the item is not a generated container or the control is not a
        /// CollapsibleAccordion, and every hover path then does nothing.
        /// </summary>
        internal CollapsibleAccordion Owner
        {
            get { return ItemsControl.ItemsControlFromItemContainer(this) as CollapsibleAccordion; }
        }

        /// <summary>
        /// Makes the default style lookup use this type as its key, so a theme style keyed on
        /// CollapsibleAccordionItem supplies the template.
        /// </summary>
        static CollapsibleAccordionItem()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(CollapsibleAccordionItem),
                new FrameworkPropertyMetadata(typeof(CollapsibleAccordionItem)));
        }

        private DispatcherTimer _ShowTimer;
        private DispatcherTimer _HideTimer;
        /// <summary>
        /// Milliseconds for both timers. Example: the pointer enters, leaves after 100 ms, and
        /// returns 150 ms later. The show timer never ticks, and re-entering stops the hide timer
        /// before its tick, so the selection never changes.
        /// </summary>
        private const int HoverDelay = 250;

        public CollapsibleAccordionItem()
        {
            _ShowTimer = new DispatcherTimer();
            _ShowTimer.Interval = TimeSpan.FromMilliseconds(HoverDelay);
            _ShowTimer.Tick += OnShowTimerTick;
            _HideTimer = new DispatcherTimer();
            _HideTimer.Interval = TimeSpan.FromMilliseconds(HoverDelay);
            _HideTimer.Tick += OnHideTimerTick;
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            ResetFlyouts();
        }

        /// <summary>
        /// Deselects only when there is an owner and it is collapsed, so an expanded accordion
        /// keeps its selection. Stopping both timers drops any pending flyout change.
        /// </summary>
        internal void ResetFlyouts()
        {
            var owner = Owner;
            if (owner != null)
            {
                if (!owner.IsExpanded)
                {
                    IsSelected = false;
                }
            }
            _ShowTimer.Stop();
            _HideTimer.Stop();
        }

        /// <summary>
        /// Called before the MouseEnter event occurs.
        /// </summary>
        /// <param name="e">Event data for the MouseEnter event.</param>
        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);
            var owner = Owner;
            if (owner != null)
            {
                // While expanded, hover is ignored and selection is left to other input. While
                // collapsed, a pending hide is cancelled before the show timer is armed.
                if (!owner.IsExpanded)
                {
                    _HideTimer.Stop();
                    _ShowTimer.Start();
                }
            }
        }

        /// <summary>
        /// Called before the MouseLeave event occurs.
        /// </summary>
        /// <param name="e">Event data for the MouseLeave event.</param>
        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            var owner = Owner;
            if (owner != null)
            {
                if (!owner.IsExpanded)
                {
                    _ShowTimer.Stop();
                    _HideTimer.Start();
                }   
            }
        }

        private void OnShowTimerTick(object sender, EventArgs e)
        {
            var owner = Owner;
            if (owner != null)
            {
                if (!owner.IsExpanded)
                {
                    // The owner is checked again at tick time, because it may have expanded or the
                    // item may have been removed during the delay.
                    if (!IsSelected)
                        IsSelected = true;
                }
            }
            // Stopping here makes the timer fire once per start rather than repeat every 250 ms.
            _ShowTimer.Stop();
        }

        private void OnHideTimerTick(object sender, EventArgs e)
        {
            var owner = Owner;
            if (owner != null)
            {
                if (!owner.IsExpanded)
                {
                    if (IsSelected)
                        IsSelected = false;
                }
            }
            _HideTimer.Stop();
        }
    }
}
