using System.Windows;
using System.Windows.Controls;
using EvtaTra.Utilities.ExtensionMethods;

namespace BrataRex
{
    /// <summary>
    /// This control contains special traits that make it automatically auto-select
    /// or perform SmartAuditing in addition to suggest the best possible match.
    /// </summary>
    public class SmartAuditingComboBox : ComboBox
    {
        #region DependencyProperties

        /// <summary>
        /// Set the SelectionStart property so the text caret position is programmatically bound
        /// </summary>
        public static readonly DependencyProperty SelectionStartProperty =
            DependencyProperty.Register("SelectionStart", typeof(int), typeof(SmartAuditingComboBox), new PropertyMetadata(0));

        /// <summary>
        /// Set the SelectionLength property so the text length is programmatically bound
        /// </summary>
        public static readonly DependencyProperty SelectionLengthProperty =
            DependencyProperty.Register("SelectionLength", typeof(int), typeof(SmartAuditingComboBox), new PropertyMetadata(0));

        public int SelectionStart
        {
            get => (int)GetValue(SelectionStartProperty);
            set => SetValue(SelectionStartProperty, value);
        }

        public int SelectionLength
        {
            get => (int)GetValue(SelectionLengthProperty);
            set => SetValue(SelectionLengthProperty, value);
        }

        #endregion

        /// <summary>
        /// Allow access to the underlying TextBox to read from the control (i.e. the selected item)
        /// </summary>
        private TextBox UnderlyingTextBox => this.TryFindVisualChild<TextBox>();

        /// <summary>
        /// Handle when the SmartAuditing ComboBox is being binded to the XAML
        /// </summary>
        /// <param name="e"></param>
        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);

            // this allows the control to programmatically decide the position and length of the highlighted selection
            if (e.Property == SelectionStartProperty && UnderlyingTextBox is TextBox startTextBox)
            {
                startTextBox.SelectionStart = (int)e.NewValue;
            }
            if (e.Property == SelectionLengthProperty && UnderlyingTextBox is TextBox lengthTextBox)
            {
                lengthTextBox.SelectionLength = (int) e.NewValue;
            }
        }
    }
}
