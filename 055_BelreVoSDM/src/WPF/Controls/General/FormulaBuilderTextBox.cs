/*
 * A formula text box that copies its caret index, selection start and selection length into
 * bindable properties, and moves the caret when ExposedCaretIndex is set from outside. It turns
 * off the base select-all-on-click so that clicks place the caret. The properties are registered
 * with plain PropertyMetadata, so bindings to them default to OneWay. A view model that should
 * receive these values needs TwoWay or OneWayToSource.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using Clipboard = System.Windows.Forms.Clipboard;
using FontFamily = System.Windows.Media.FontFamily;
using KeyEventArgs = System.Windows.Input.KeyEventArgs;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class FormulaBuilderTextBox : EnterToExecuteCommandTextBox
    {
        #region Public Members

        public static readonly DependencyProperty ExposedCaretIndexProperty =
            DependencyProperty.Register("ExposedCaretIndex", typeof(int), typeof(FormulaBuilderTextBox),
                new PropertyMetadata(default(int)));

        public static readonly DependencyProperty ExposedSelectionStartingIndexProperty =
            DependencyProperty.Register("ExposedSelectionStartingIndex", typeof(int), typeof(FormulaBuilderTextBox),
                new PropertyMetadata(default(int)));

        public static readonly DependencyProperty ExposedSelectionLengthProperty =
            DependencyProperty.Register("ExposedSelectionLength", typeof(int), typeof(FormulaBuilderTextBox),
                new PropertyMetadata(default(int)));

        public override bool ShouldSelectAllWhenGotFocus
        {
            get
            {
                return false;
            }
        }

        public int ExposedCaretIndex
        {
            get { return (int)GetValue(ExposedCaretIndexProperty); }
            set { SetValue(ExposedCaretIndexProperty, value); }
        }

        public int ExposedSelectionStartingIndex
        {
            get { return (int)GetValue(ExposedSelectionStartingIndexProperty); }
            set { SetValue(ExposedSelectionStartingIndexProperty, value); }
        }

        public int ExposedSelectionLength
        {
            get { return (int)GetValue(ExposedSelectionLengthProperty); }
            set { SetValue(ExposedSelectionLengthProperty, value); }
        }

        #endregion

        protected override void OnSelectionChanged(RoutedEventArgs e)
        {
            base.OnSelectionChanged(e);

            // Selection start is republished only together with a caret change. A selection change
            // that leaves the caret in place keeps the old ExposedSelectionStartingIndex.
            if (ExposedCaretIndex != CaretIndex)
            {
                ExposedCaretIndex = CaretIndex;
                ExposedSelectionStartingIndex = SelectionStart;
            }

            if (ExposedSelectionLength != SelectionLength)
            {
                ExposedSelectionLength = SelectionLength;
            }
        }

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            if (e.Property == ExposedCaretIndexProperty)
            {
                // This also runs when OnSelectionChanged copies CaretIndex out. For a click at
                // position 7, ExposedCaretIndex becomes 7 and CaretIndex is set back to the same
                // 7, so the exchange ends there.
                CaretIndex = (int) e.NewValue;
            }
        }
    }
}
