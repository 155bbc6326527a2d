/*
 * Supplies an in-place WPF text editor that native code drives through IWindowlessTextHost. The
 * constructor copies alignment, colours, font and margin from the given IWindowlessTextBox.
 * Keyboard, focus and text events are reported back to that box as cancel, commit or change.
 * Coordinates from native code are device pixels; they are divided by the per-axis DPI scale and
 * stored as Canvas attached properties, which take effect only inside a Canvas. Once Hide removes
 * the editor from its Canvas and drops the native box reference, no further notifications are
 * sent.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace BelreVo.Platform.WelleDor
{
    /// <summary>
    /// implements a windowless texthost for chart's textboxes
    /// </summary>
    internal class WindowlessTextHost : TextBox, IWindowlessTextHost
    {
        #region Private Fields

        private bool _allowNewLines;
        /// <summary>
        /// Holds the magnitude of the native font height, from which SetFontScale derives FontSize.
        /// </summary>
        private double _baseFontHeight;
        private WelleDorBase _hostElement;

        /// <summary>
        /// set once the initial text has been applied; text changes are reported
        /// to the text box only after that
        /// </summary>
        private readonly bool _setText;

        private IWindowlessTextBox _txtBox;
        /// <summary>
        /// Device-to-WPF factors, with Item1 for X and Item2 for Y; every device-pixel value from
        /// native code is divided by them.
        /// </summary>
        private Tuple<double, double> _dpiScale;

        #endregion

        #region Private Methods

        private static Color ColorFromCOLORREF(int color)
        {
            // Red sits in the lowest byte, then green, then blue, so 0x0000FF yields red and
            // 0xFF0000 blue; any top byte is ignored.
            var r = (Byte)((255) & color);
            var g = (Byte)((255) & (color >> 8));
            var b = (Byte)((255) & (color >> 16));
            return System.Windows.Media.Color.FromRgb(r, g, b);
        }

        #endregion

        #region Construction

        public WindowlessTextHost(
            WelleDorBase hostElement,
            IWindowlessTextBox textBox,
            string initialText,
            bool allowNewLines,
            Tuple<double, double> dpiScale)
        {
            _txtBox = textBox;
            _hostElement = hostElement;
            _allowNewLines = allowNewLines;
            _dpiScale = dpiScale;

            Style = null;

            VerticalContentAlignment = VerticalAlignment.Center;

            // Native alignment 0 maps to left and 2 to right; any other value centres the text.
            var horizontalAlignment = textBox.GetTextAlignment();
            switch (horizontalAlignment)
            {
                case 0:
                    HorizontalContentAlignment = HorizontalAlignment.Left;
                    break;
                case 2:
                    HorizontalContentAlignment = HorizontalAlignment.Right;
                    break;
                default:
                    HorizontalContentAlignment = HorizontalAlignment.Center;
                    break;

            }

            Typography.CapitalSpacing = false;
            Typography.Kerning = false;

            HorizontalScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Hidden;
            VerticalScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Hidden;

            TextWrapping = allowNewLines ? TextWrapping.WrapWithOverflow : TextWrapping.NoWrap;
            BorderThickness = new Thickness(0);
            BorderBrush = null;

            AcceptsReturn = true;

            TextOptions.SetTextFormattingMode(this, TextFormattingMode.Display);

            // Multi-line editors get a fully transparent background whose RGB is the inverse of
            // the font colour, so black text gives transparent white. Single-line editors take the
            // native background colour.
            var fontColor = ColorFromCOLORREF(textBox.GetFontColor());
            Foreground = new SolidColorBrush(fontColor);

            // transparent background when new lines are allowed
            if (allowNewLines)
                Background = new SolidColorBrush(System.Windows.Media.Color.FromArgb(0, (Byte)(255 - fontColor.R), (Byte)(255 - fontColor.G), (Byte)(255 - fontColor.B)));
            else
                Background = new SolidColorBrush(ColorFromCOLORREF(textBox.GetBGColor()));

            var fontDesc = textBox.GetLogFontW();
            // LOGFONT heights may be negative, so only the magnitude is kept. It must be stored
            // before SetFontScale runs on the next line, because that method reads it.
            _baseFontHeight = Math.Abs(fontDesc.lfHeight);
            SetFontScale(textBox.GetFontScale());

            FontFamily = new FontFamily(fontDesc.lfFaceName);
            FontStyle = fontDesc.lfItalic != 0 ? FontStyles.Italic : FontStyles.Normal;
            FontStretch = FontStretches.Normal;
            // Only the exact weights 100 to 900 in steps of 100 are mapped; any other value, such
            // as 0 or 450, leaves the default FontWeight.
            switch (fontDesc.lfWeight)
            {
                case 100:
                    FontWeight = FontWeights.Thin;
                    break;
                case 200:
                    FontWeight = FontWeights.ExtraLight;
                    break;
                case 300:
                    FontWeight = FontWeights.Light;
                    break;
                case 400:
                    FontWeight = FontWeights.Normal;
                    break;
                case 500:
                    FontWeight = FontWeights.Medium;
                    break;
                case 600:
                    FontWeight = FontWeights.SemiBold;
                    break;
                case 700:
                    FontWeight = FontWeights.Bold;
                    break;
                case 800:
                    FontWeight = FontWeights.ExtraBold;
                    break;
                case 900:
                    FontWeight = FontWeights.Heavy;
                    break;
            }

            // The text is assigned while _setText is still false, so this first TextChanged isn't
            // reported to the native box.
            Text = initialText;

            _setText = true;
        }

        #endregion

        #region IWindowlessTextHost Members

        public String GetText()
        {
            return Text;
        }

        public void SetText(String text)
        {
            Text = text;
        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// Escape always cancels and is swallowed, even after Hide has cleared the native box. In a
        /// single-line editor, Enter without Shift commits and is swallowed. Shift+Enter, and any
        /// Enter in a multi-line editor, reach the base TextBox, which inserts a line break because
        /// AcceptsReturn is true.
        /// </summary>
        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.Escape:
                    if (null != _txtBox)
                    {
                        _txtBox.OnTextCanceled();
                    }
                    e.Handled = true;
                    return;

                case Key.Enter:
                    if (!_allowNewLines)
                    {
                        if (!Keyboard.IsKeyDown(Key.LeftShift)
                            && !Keyboard.IsKeyDown(Key.RightShift))
                        {
                            if (null != _txtBox)
                            {
                                _txtBox.OnTextComitted();
                            }
                            e.Handled = true;
                            return;
                        }
                    }
                    break;
            }

            base.OnPreviewKeyDown(e);
        }

        protected override void OnMouseEnter(MouseEventArgs e)
        {
            //make sure to set the source of the new OnMouseLeave event to avoid causing a recursive OnMouseMove event
            var mouseLeaveEventHandlerArgs = new MouseEventArgs(e.MouseDevice, e.Timestamp, e.StylusDevice);
            // A copy of the args is sent to the host as MouseLeave, so the chart stops tracking the
            // pointer while it is over the text box.
            mouseLeaveEventHandlerArgs.RoutedEvent = UIElement.MouseLeaveEvent;
            mouseLeaveEventHandlerArgs.Source = _hostElement;
            _hostElement.RaiseEvent(mouseLeaveEventHandlerArgs);
            base.OnMouseEnter(e);
        }

        /// <summary>
        /// Called when the text/caret changes
        /// </summary>
        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            // Changes made after construction are forwarded until Hide clears _txtBox. The base
            // call runs either way, so TextChanged handlers still fire.
            if (null != _txtBox && _setText)
            {
                _txtBox.OnTextChanged();
            }

            base.OnTextChanged(e);
        }

        /// <summary>
        /// Called when this text box loses focus
        /// </summary>
        protected override void OnLostFocus(RoutedEventArgs e)
        {
            // Leaving the editor commits the text just as Enter does in single-line mode, unless
            // Hide has already dropped the native box.
            base.OnLostFocus(e);

            // lost focus
            if (null != _txtBox)
            {
                _txtBox.OnTextComitted();
            }
        }

        /// <summary>
        /// Padding is the native margin times the font scale, divided by the DPI factors, with 2
        /// above and below. FontSize is the base height divided by the scale and rounded, then
        /// divided by the Y factor: base 24, scale 2 and factor 1.5 give 12 / 1.5 = 8. A scale of 0
        /// uses the base height undivided. The method does nothing once Hide has cleared the native
        /// box.
        /// </summary>
        public void SetFontScale(double fontScale)
        {
            if (_txtBox != null)
            {
                var margin = _txtBox.GetMargin();
                Padding = new Thickness(
                    margin * fontScale / _dpiScale.Item1,
                    2, 
                    margin * fontScale / _dpiScale.Item2,
                    2);

                FontSize = fontScale != 0 ? Math.Round(_baseFontHeight / fontScale): _baseFontHeight;
                FontSize /= _dpiScale.Item2;
            }
        }

        /// <summary>
        /// Sets the top-left and size of the control. position is relative to the control host element
        /// </summary>
        public void SetWindowPos(
            int left,
            int top,
            int width,
            int height)
        {
            if (_allowNewLines)
            {
                // Multi-line editors take the whole rectangle, converted to WPF units, moved 3 up
                // and left and grown by 4 each way. Left 150 at factor 1.5 gives Canvas.Left 97,
                // and width 300 gives 204.
                var margin = 2;
                SetValue(Canvas.LeftProperty, left / _dpiScale.Item1 - margin - 1);
                SetValue(Canvas.TopProperty, top / _dpiScale.Item2 - margin - 1);
                SetValue(WidthProperty, width / _dpiScale.Item1 + 2 * margin);
                SetValue(HeightProperty, height / _dpiScale.Item2 + 2 * margin);
            }
            else
            {
                // Single-line editors are only positioned. Right-aligned ones are anchored by
                // Canvas.Right, measured from the parent's rendered width, so the parent must be a
                // Canvas. With parent width 500, left 300, box width 150 and factor 1.5, the
                // result is 500 − 450 / 1.5 + 2 = 202.
                if (HorizontalContentAlignment == HorizontalAlignment.Right)
                {
                    double parentWidth = (Parent as System.Windows.Controls.Canvas).RenderSize.Width;
                    SetValue(Canvas.RightProperty, parentWidth - ((left + width) / _dpiScale.Item1) + 2);
                }
                else if (HorizontalContentAlignment == HorizontalAlignment.Left)
                {
                    SetValue(Canvas.LeftProperty, left / _dpiScale.Item1 - 2);
                }
                else
                {
                    SetValue(Canvas.LeftProperty, left / _dpiScale.Item1 - 2);
                }
                SetValue(Canvas.TopProperty, top / _dpiScale.Item2 - 2);
            }
        }


        /// <summary>
        /// Shows the UIElement
        /// </summary>
        public void Show()
        {
            Visibility = System.Windows.Visibility.Visible;
        }

        /// <summary>
        /// Hides the UIElement and removes it from its canvas
        /// </summary>
        public void Hide()
        {
            // When the parent is a Canvas, the editor is removed from it and _txtBox is cleared,
            // which stops all further notifications. Under any other parent, _txtBox is kept.
            Visibility = System.Windows.Visibility.Collapsed;
            if (Parent is System.Windows.Controls.Canvas)
            {
                if ((Parent as System.Windows.Controls.Canvas).Children.Contains(this))
                {
                    (Parent as System.Windows.Controls.Canvas).Children.Remove(this);
                }
                if (null != _txtBox)
                {
                    _txtBox = null;
                }
            }
        }
        #endregion

    }
}
