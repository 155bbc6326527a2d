/*
 * Address-bar combo box that logs usage events when it gains keyboard focus or opens its
 * drop-down, and turns clicks on item buttons into a bound command. The constructor hooks the
 * bubbling Click event, so any button in the template reaches OnChildComponentMouseUp. That
 * handler runs SelectItemCommand and then sets SelectedItem, while the empty OnSelectionChanged
 * keeps base selection handling from running.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using BelreVo.SDM.WPF.Controls.General;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.Utilities;
using SDMUtilities.Models;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.Controls
{
    public class AddressComboBox : HintComboBox
    {
        // Using a DependencyProperty as the backing store for SelectItemCommand.
        // This enables animation, styling, binding, etc...
        public static readonly DependencyProperty SelectItemCommandProperty =
            DependencyProperty.Register("SelectItemCommand", typeof(ICommand), typeof(AddressComboBox), new PropertyMetadata(null));

        public AddressComboBox()
        {
            // Click bubbles, so this one handler catches buttons anywhere in the control's visual
            // tree, including those inside drop-down items.
            AddHandler(ButtonBase.ClickEvent, new RoutedEventHandler(OnChildComponentMouseUp));
        }

        public ICommand SelectItemCommand
        {
            get { return (ICommand)GetValue(SelectItemCommandProperty); }
            set { SetValue(SelectItemCommandProperty, value); }
        }

        /// <summary>
        /// Left empty, so no base selection handling runs, including raising SelectionChanged, when
        /// the click handler sets SelectedItem.
        /// </summary>
        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
        }

        protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            // GotKeyboardFocus bubbles, so this also logs when focus lands on an inner element
            // such as the editable text box.
            base.OnGotKeyboardFocus(e);
            UsageLogger.Log(SdmUsageEvent.UrlBarFocused);
        }

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            // Only opening is logged; closing also changes IsDropDownOpenProperty but is ignored
            // here.
            if (e.Property == IsDropDownOpenProperty && IsDropDownOpen)
            {
                UsageLogger.Log(SdmUsageEvent.UrlBarDropdownExpanded);
            }
        }

        private void OnChildComponentMouseUp(object sender, RoutedEventArgs e)
        {
            if (!(e.OriginalSource is ButtonBase originalButton))
            {
                return;
            }

            // Other named buttons fall through untouched. The drop-down closes before the item
            // lookup, even if no command ends up running.
            if (originalButton.Name.Equals("BtnComboBoxItem"))
            {
                IsDropDownOpen = false;
                ComboBoxItem item = SdmVisualTreeHelper.TryFindParent<ComboBoxItem>(originalButton);

                // The command runs only for items whose data is an IDocumentDefinition, and it
                // runs before SelectedItem is set. The click is not marked handled and keeps
                // bubbling.
                if (item?.DataContext != null && item.DataContext is IDocumentDefinition && SelectItemCommand != null)
                {
                    SelectItemCommand.Execute(item.DataContext);
                    SelectedItem = item.DataContext;
                }
            }
        }

        protected override void OnExposedIsFocusedChanged()
        {
            // When the exposed focus flag is set but WPF focus is not on the combo box itself,
            // focus moves into the template's EditableTextBox; if that part is absent nothing
            // happens.
            if (this.ExposedIsFocused && !this.IsFocused)
            {
                var box = SdmVisualTreeHelper.FindVisualChildByName<TextBox>(this, "EditableTextBox");
                box?.Focus();
            }
        }
    }
}
