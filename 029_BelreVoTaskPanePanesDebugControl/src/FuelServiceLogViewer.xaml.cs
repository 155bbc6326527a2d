using System;
using System.Windows;

using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Panes.Debug.Controls
{
    /// <summary>
    /// This class provides an MDI window to display the contents provided in the constructor,
    /// these contents are good for the document upload log, the document service log, onDrop log,
    /// etc.
    /// </summary>
    public partial class FuelServiceLogViewer : Window
    {
        #region Construction

        /// <summary>
        /// Initializes a new instance of the <see cref="FuelServiceLogViewer"/> class.
        /// </summary>
        /// <param name="contents">Contents of the log</param>
        public FuelServiceLogViewer(string contents)
        {
            InitializeComponent();

            // The contents are set only once, here. The box is read-only, so Copy always takes
            // this text.
            ContentsTextBox.Text = contents;
        }

         #endregion

        private void CheckBox_Checked(object sender, RoutedEventArgs e)
        {
            // This guards against the checkbox event firing while InitializeComponent runs, before
            // the text box field is assigned.
            if (ContentsTextBox == null)
            {
                return;
            }

            // One handler serves both Checked and Unchecked. A null (indeterminate) state counts
            // as unchecked and gives no wrapping.
            if (WordwrapCheckbox.IsChecked.GetValueOrDefault())
            {
                ContentsTextBox.TextWrapping = TextWrapping.Wrap;
            }
            else
            {
                ContentsTextBox.TextWrapping = TextWrapping.NoWrap;
            }
        }
       
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            if (ContentsTextBox == null)
            {
                return;
            }

            // Clipboard.SetText can throw when another process holds the clipboard. A failed copy
            // is ignored and the window stays open.
            try
            {
                Clipboard.SetText(ContentsTextBox.Text);
            }
            catch (Exception)
            {
                // Clipboard failure is not a critical event to be logged.
            }
        }
    }
}
