using System.Collections;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;

namespace BelreVo.Platform.WelleDor
{
    /// <summary>
    /// A WPF-bindable wrapper around a native IWindowlessMenuItem.  It only exposes
    /// the information needed to display the item in a WPF context menu.
    /// </summary>
    class OurMenuItem : DependencyObject
    {
        /// <summary>
        /// Dependency property for binding MenuItem Childs to ItemSource. Needed to modify Childs at runtime.
        /// </summary>
        public static readonly DependencyProperty ItemsSourceProperty
            = DependencyProperty.Register(nameof(ItemsSource), typeof(IList), typeof(OurMenuItem), new PropertyMetadata(new List<OurMenuItem>()));

        /// <summary>
        /// Dependency property for SubmenuOpened. Needed call expanding method only if it's not than run at previours time.
        /// </summary>
        public static readonly DependencyProperty IsSubmenuOpenProperty
            = DependencyProperty.Register(nameof(IsSubmenuOpen), typeof(bool), typeof(OurMenuItem), new PropertyMetadata(false,onMenuExpand)); 
        
        /// <summary>
        /// Wraps click so a bound MenuItem can raise Click through a command; the command passes
        /// the MenuItem, not this wrapper, as the sender.
        /// </summary>
        private readonly RelayCommand<MenuItem> _clickCmd;

        public OurMenuItem()
        {
            _clickCmd = new RelayCommand<MenuItem>(click);
            SetValue(ItemsSourceProperty, new List<OurMenuItem>());
        }

        /// <summary>
        /// Dependency property for binding MenuItem Childs to ItemSource. Needed to modify Childs at runtime.
        /// </summary>
        public IEnumerable ItemsSource
        {
            // Stored as IList. Assigning an IEnumerable that is not an IList makes SetValue throw,
            // because the property type is IList.
            get => (IList)GetValue(ItemsSourceProperty);
            set => SetValue(ItemsSourceProperty, value);
        }

        /// <summary>
        /// Dependency property for SubmenuOpened. Needed call expanding method only if it's not than run at previours time.
        /// </summary>
        public bool IsSubmenuOpen
        {
            get => (bool)GetValue(IsSubmenuOpenProperty);
            set => SetValue(IsSubmenuOpenProperty, value);
        }

        /// <summary>
        /// Raises SubmenuOpened only on the false-to-true change. Closing the submenu sets it to
        /// false and raises nothing, so one open raises one event.
        /// </summary>
        private static void onMenuExpand(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is OurMenuItem omi && (bool)e.NewValue == true)
                omi.SubmenuOpened?.Invoke(omi, new RoutedEventArgs());
        }

        public string Header { get; set; }

        public bool IsChecked { get; set; }

        public bool IsEnabled { get; set; }

        /// <summary>
        /// This is the actual IWindowlessMenuItem object that is being wrapped.  It's a COM object
        /// that we auto-interop against.
        /// </summary>
        
        public IWindowlessMenuItem Tag { get; set; }

        /// <summary>
        /// Plain delegate property, not an event. += and -= rebuild the delegate, and a null Click
        /// makes click throw.
        /// </summary>
        public RoutedEventHandler Click { get; set; }

        /// <summary>
        /// This event needs to fire when the submenu is opening, so we can lazily populate
        /// the menu.  Populating it at creation time is expensive, and a large amount
        /// of work would be thrown away as users look for submenus.
        /// </summary>
        public RoutedEventHandler SubmenuOpened { get; set; }

        public ICommand ClickCmd => _clickCmd;

        /// <summary>
        /// Throws NullReferenceException if no Click handler is attached.
        /// </summary>
        private void click(MenuItem item)
        {
            Click(item, new RoutedEventArgs());
        }
    }
}
