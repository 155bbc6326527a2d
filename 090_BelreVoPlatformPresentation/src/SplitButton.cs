/*
 * Extends Button with a drop-down payload in DropDownContent and an IsOpen flag that a control
 * template can bind to. Every change of IsOpen passes through OnPropertyChanged, which raises the
 * bubbling Opened or Closed routed event. It also passes through the property callback, which
 * moves focus back to the button when the drop-down closes while focus is inside the control.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Presentation
{
    public class SplitButton : Button
    {
        /// <summary>
        /// AffectsRender requests a new render pass whenever the content or the open state changes.
        /// </summary>
        public static readonly DependencyProperty DropDownContentProperty = DependencyProperty.Register(
            nameof(DropDownContent), typeof(object), typeof(SplitButton),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));
        public static readonly DependencyProperty IsOpenProperty = DependencyProperty.Register(
            nameof(IsOpen), typeof(bool), typeof(SplitButton),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsRender, OnIsOpenChanged));
        public static readonly RoutedEvent ClosedEvent = EventManager.RegisterRoutedEvent(nameof(Closed),
            RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SplitButton));
        public static readonly RoutedEvent OpenedEvent = EventManager.RegisterRoutedEvent(nameof(Opened),
            RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SplitButton));

        static SplitButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(SplitButton),
                new FrameworkPropertyMetadata(typeof(SplitButton)));
        }
        public SplitButton()
        {
        }

        public object DropDownContent
        {
            get => GetValue(DropDownContentProperty);
            set => SetValue(DropDownContentProperty, value);
        }
        public bool IsOpen
        {
            get => (bool)GetValue(IsOpenProperty);
            set => SetValue(IsOpenProperty, value);
        }
        /// <summary>
        /// Focus returns to the button only on closing and only when focus was within the control,
        /// so closing while focus is elsewhere does not pull focus here.
        /// </summary>
        private static void OnIsOpenChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            SplitButton sb = d as SplitButton;
            if (sb != null && !(bool)e.NewValue && sb.IsKeyboardFocusWithin)
                sb.Focus();
        }
        public event RoutedEventHandler Closed
        {
            add { AddHandler(ClosedEvent, value); }
            remove { RemoveHandler(ClosedEvent, value); }
        }
        public event RoutedEventHandler Opened
        {
            add { AddHandler(OpenedEvent, value); }
            remove { RemoveHandler(OpenedEvent, value); }
        }
        /// <summary>
        /// Runs for every property change on the button; only IsOpen leads to the Opened or Closed
        /// event.
        /// </summary>
        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            if (e.Property == IsOpenProperty)
                OnIsOpenPropertyChanged(e);
        }
        private void OnIsOpenPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
                RaiseOpenedEvent();
            else
                RaiseClosedEvent();
        }
		private void RaiseOpenedEvent()
	    {
            RoutedEventArgs args = new RoutedEventArgs(OpenedEvent);
            RaiseEvent(args);
	    }
        
        private void RaiseClosedEvent()
        {
            RoutedEventArgs args = new RoutedEventArgs(ClosedEvent);
            RaiseEvent(args);
        }
        /// <summary>
        /// Does nothing when already closed. ClearValue first drops any local value; if IsOpen
        /// still reads true, for example from a style or binding, it is then set to false locally.
        /// </summary>
        private void Close()
        {
            if (IsOpen)
            {
                ClearValue(IsOpenProperty);
                if (IsOpen)
                    IsOpen = false;
            }
        }
    }
}
