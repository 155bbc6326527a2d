/*
 * Hosts a BelreVoTypeaheadWidget inside a user control, exposes it as Widget, and passes keyboard
 * focus that lands on the control on to the widget's editable text box.
 */
namespace BelreVo.Platform.Presentation.Typeahead {
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;

    public partial class IDWidgetTypeaheadControl : UserControl {
        public IDWidgetTypeaheadControl() {
            InitializeComponent();
        }

        public BelreVoTypeaheadWidget Widget {
            get { return this.TypeaheadWidget; }
        }

        protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e) {
            base.OnGotKeyboardFocus(e);
            if (this.Widget.EditableTextBoxPart != null && !this.Widget.EditableTextBoxPart.IsKeyboardFocusWithin) {
                this.Widget.EditableTextBoxPart.Focus();
            }
        }
    }
}
