/*
 * Lets the user enter a date either by typing into an editable combo box or by picking it from a
 * calendar inside a submenu. A calendar pick writes the date as text into the combo box, pushes
 * that text to its binding source through UpdateSource and closes the submenu. Return pushes typed
 * text the same way. A bare F4 also pushes the text, then toggles anchoring on the
 * ArgumentInstanceViewModel found in DataContext.
 */
using System;
using System.CodeDom;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Properties;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using System.Windows;
using System.Windows.Media.Animation;
using System.Windows.Threading;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    /// <summary>
    /// Interaction logic for DateArgumentControl.xaml
    /// </summary>
    public partial class DateArgumentControl : UserControl
    {
        #region Constructors
        public DateArgumentControl()
        {
            InitializeComponent();
            // Calendar events are wired in code after InitializeComponent, once theCalendar
            // exists.
            theCalendar.SelectedDatesChanged += SelectedDateChanged;
            theCalendar.DisplayModeChanged += DisplayModeChanged;
        }
        #endregion //Constructors

        #region Event Handlers
        //prevent the keyboard from restoring the calendar
        private void DisplayModeChanged(object sender, CalendarModeChangedEventArgs e)
        {
            try
            {
                theCalendar.Focus();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void SelectedDateChanged(object sender, EventArgs e)
        {
            try
            {
                // A cleared selection gives a null SelectedDate and leaves the text as it was.
                if (theCalendar.SelectedDate != null)
                {
                    // The fixed en-US culture, with user overrides turned off, makes the short
                    // date pattern month/day/four-digit year whatever the machine settings are.
                    ValueCombo.Text = theCalendar.SelectedDate.Value.Date.ToString("d", new System.Globalization.CultureInfo("en-US", false)); //needed for quoting dates everywhere //DE28045 (Unlike function argument date picker) always use m/d/y in the C&C task pane.
                    // The text is set first so the value pushed to the source is the newly picked
                    // date.
                    UpdateSource();
                    DatePicker.IsSubmenuOpen = false;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void ValueCombo_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                {
                    UpdateSource();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void UpdateSource()
        {
            //need not null check to support design time
            if (ValueCombo != null)
            {
                ValueCombo.GetBindingExpression(ComboBox.TextProperty).UpdateSource();
            }
        }
        #endregion //Event Handlers

        private void UserControl_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                // Only F4 with no Alt, Control or Shift is taken; any combination with a modifier
                // passes through untouched.
                if (e.Key == Key.F4 && (e.KeyboardDevice.Modifiers & ModifierKeys.Alt) == 0 && 
                    (e.KeyboardDevice.Modifiers & ModifierKeys.Control) == 0 && 
                    (e.KeyboardDevice.Modifiers & ModifierKeys.Shift) == 0)
                {
                    UpdateSource();
                    var viewModel = DataContext as ArgumentInstanceViewModel;
                    if (viewModel != null)
                    {
                        viewModel.ToggleAnchoring();
                    }
                    // Marking the tunneling preview event handled keeps F4 from reaching the combo
                    // box, which would otherwise toggle its dropdown.
                    e.Handled = true;
                }
            }    
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }

}
