using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.InputMasks;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>
    /// A masked text field.  This is an unstyled text field which can use an
    /// <code>IInputMask</code> to restrict the range of valid input.
    /// </summary>
    /// <seealso cref="IInputMask"/>
    public partial class MaskedTextBox : TextBox
    {
        /// <summary>
        /// Getter and setter for the control's unique <code>IInputMask</code>.
        /// 
        /// A <code>MaskedTextBox</code> can always have a null mask, which will
        /// disable masking.
        /// </summary>
        public IInputMask InputMask
        {
            get { return (IInputMask)GetValue(ValidatorProperty); }
            set { SetValue(ValidatorProperty, value); }
        }

        /// <summary>
        /// Construct a <code>MaskedTextBox</code>.
        /// </summary>
        public MaskedTextBox() {
            this.InitializeComponent();
        }

        /// <summary>
        /// Event handler for paste events.
        /// </summary>
        private void TextBox_Pasting(object sender, DataObjectPastingEventArgs e) {
            // The mask checks the current text plus the pasted string appended to the end; the
            // caret position and any selected text are not taken into account. A non-empty result
            // is the error, and it is shown as the tooltip.
            String error = InputMask == null ?
                String.Empty : InputMask.Mask(this.Text + (string)e.DataObject.GetData(typeof(string)));
            // An empty string clears the tooltip, so any earlier error disappears once input
            // passes the mask.
            this.ToolTip = error;
            if (error.Equals(String.Empty))
                return;
            else
                e.CancelCommand();
        }

        /// <summary>
        /// Event handler for input key events.
        /// </summary>
        private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e) {
            // Same check as for paste. Setting Handled stops the character from reaching the text
            // box.
            String error = InputMask == null ?
                String.Empty : InputMask.Mask(this.Text + e.Text);
            this.ToolTip = error;
            if (error.Equals(String.Empty))
                return;
            else
                e.Handled = true;
        }


        // dependency property registration

        public static readonly DependencyProperty ValidatorProperty =
            DependencyProperty.Register("InputMask", typeof(IInputMask), typeof(MaskedTextBox));
    }
}
