/*
 * A toggle button that opens an attached context menu directly below itself when clicked, with its
 * checked state bound to whether that menu is open. It also carries a view model and a target
 * element as dependency properties for owners and templates to bind. A click runs the button's
 * Command first and does nothing at all when no menu is attached.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace BrataRex.SplitButton
{
    [TemplatePart(Name = "PART_Button", Type = typeof(ButtonBase))]
    public class SplitButtonBase : ToggleButton
    {
        public static readonly DependencyProperty ViewModelProperty = DependencyProperty.Register(
            "ViewModel",
            typeof(SplitButtonViewModel),
            typeof(SplitButtonBase),
            new PropertyMetadata(null));

        public static readonly DependencyProperty DropDownContextMenuProperty = DependencyProperty.Register(
            "DropDownContextMenu",
            typeof(ContextMenu),
            typeof(SplitButtonBase),
            new UIPropertyMetadata(null));

        public static readonly DependencyProperty TargetProperty = DependencyProperty.Register(
            "Target",
            typeof(UIElement),
            typeof(SplitButtonBase));

        public SplitButtonBase()
        {
            // The binding source is the control itself, so IsChecked follows
            // DropDownContextMenu.IsOpen and the button shows checked while the menu is open.
            var binding = new Binding("DropDownContextMenu.IsOpen") { Source = this };
            this.SetBinding(ToggleButton.IsCheckedProperty, binding);
        }

        public SplitButtonViewModel ViewModel
        {
            get => (SplitButtonViewModel)this.GetValue(ViewModelProperty);
            set => this.SetValue(ViewModelProperty, value);
        }

        public ContextMenu DropDownContextMenu
        {
            get => this.GetValue(DropDownContextMenuProperty) as ContextMenu;
            set => this.SetValue(DropDownContextMenuProperty, value);
        }

        public bool Enabled
        {
            get => this.IsEnabled;
            set => this.IsEnabled = value;
        }

        public UIElement Target
        {
            get => this.GetValue(TargetProperty) as UIElement;
            set => this.SetValue(TargetProperty, value);
        }

        /// <summary>
        /// The base toggle behaviour is not called, so IsChecked changes only through the binding
        /// to the menu.
        /// </summary>
        protected override void OnClick()
        {
            if (this.DropDownContextMenu == null)
            {
                return;
            }

            // Runs with a null parameter before the menu opens, and also when the menu is already
            // open.
            this.Command?.Execute(null);

            if (!this.DropDownContextMenu.IsOpen)
            {
                this.DropDownContextMenu.PlacementTarget = this;
                this.DropDownContextMenu.Placement = PlacementMode.Bottom;
                // Inside this branch IsOpen is false, so this always sets it to true; a menu that
                // is already open is left open.
                this.DropDownContextMenu.IsOpen = !this.DropDownContextMenu.IsOpen;
            }
        }
    }
}
