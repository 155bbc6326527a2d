/*
 * Turns a toggle button into a drop-down. Checking it opens Menu below the button, unchecking it
 * closes Menu, and the menu hiding on its own unchecks the button again. All menu handling runs
 * from the IsChecked property change, so setting IsChecked from a binding opens or closes the menu
 * just as a click does.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class DropDownMenuButton : IconToggleButton
    {
        public static readonly DependencyProperty MenuProperty =
            DependencyProperty.Register("Menu", typeof(System.Windows.Controls.ContextMenu), typeof(DropDownMenuButton), new PropertyMetadata(default(System.Windows.Controls.ContextMenu)));

        public System.Windows.Controls.ContextMenu Menu
        {
            get { return (System.Windows.Controls.ContextMenu)GetValue(MenuProperty); }
            set { SetValue(MenuProperty, value); }
        }

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);

            if (e.Property == IsCheckedProperty)
            {
                OnIsCheckedChanged(IsChecked.GetValueOrDefault());
            }
        }

        protected override void OnInitialized(EventArgs e)
        {
            base.OnInitialized(e);

            if (Menu != null)
            {
                // Only the Menu present at initialization gets this handler. A menu assigned later
                // still follows IsChecked but does not uncheck the button when it hides.
                Menu.IsVisibleChanged += MenuOnIsVisibleChanged;
            }
        }

        private void MenuOnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs dependencyPropertyChangedEventArgs)
        {
            if (!Menu.IsVisible)
            {
                // Unchecking runs OnIsCheckedChanged again with false, which sets IsOpen to false
                // on the menu that is already hidden.
                IsChecked = false;
            }
        }

        protected void OnIsCheckedChanged(bool isChecked)
        {
            if (isChecked)
            {
                if (Menu != null)
                {
                    Menu.PlacementTarget = this;
                    Menu.Placement = PlacementMode.Bottom;
                    Menu.IsOpen = true;
                }
            }
            else
            {
                if (Menu != null)
                {
                    Menu.IsOpen = false;
                }
            }
        }
    }
}
