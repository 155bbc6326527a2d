using BelreVo.Platform.WelleDor.Formatter.Controls.Extensions;
using BelreVo.Platform.Presentation;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Media.Animation;
using winforms = System.Windows.Forms;
using drawing = System.Drawing;

namespace BelreVo.Platform.WelleDor.Formatter.Controls
{
    /// <summary>
    /// This control presents a split button dropdown allowing the selection of a
    /// color and mode for chart series coloring. The control makes use of the
    /// <see cref="P:AutomaticColor"/> and <see cref="P:ColorPalette"/>
    /// dependency properties for determining the choices. 
    /// 
    /// Additionally, the control provides access to the machinery defined 
    /// in ColorDialog for showing the standard color dialog to allow
    /// the user to choose a non-preset color.
    /// 
    /// Use the <see cref="P:ColorData"/> property to bind to the color
    /// and display mode for the series. This control will change the Color property, and Mode
    /// to reflect the chosen value in the dropdown, and will update the dependency property
    /// values to reflect any data context changes.
    /// </summary>
    public class ChartColorPicker : Control
    {
        public static readonly DependencyProperty AutomaticColorProperty;
        public static readonly DependencyProperty ColorPaletteProperty;

        static ChartColorPicker()
        {
            // AutomaticColor, ColorPalette and ColorData must be registered in this order because
            // the ColorData default is built from the same color as AutomaticColor.
            AutomaticColorProperty = DependencyProperty.Register("AutomaticColor", typeof(Color), typeof(ChartColorPicker),
                new FrameworkPropertyMetadata(Color.FromRgb(0, (byte)174, (byte)239), new PropertyChangedCallback(OnAutomaticColorChanged))
                { BindsTwoWayByDefault = true, AffectsRender = true }
                );

            // This default list is one shared instance, used by every picker that does not set its
            // own palette.
            ColorPaletteProperty = DependencyProperty.Register("ColorPalette", typeof(IEnumerable<ChartColorData>), typeof(ChartColorPicker),
                new FrameworkPropertyMetadata(new List<ChartColorData>()
                {
                    Color.FromRgb(0, (byte)174, (byte)239).AsDefinedChartColor(),
                    Color.FromRgb((byte)153, (byte)204, (byte)51).AsDefinedChartColor(),
                    Color.FromRgb((byte)154, (byte)51, (byte)102).AsDefinedChartColor(),
                    Color.FromRgb((byte)255, (byte)204, (byte)0).AsDefinedChartColor(),
                    Color.FromRgb((byte)150, (byte)150, (byte)150).AsDefinedChartColor(),
                    Color.FromRgb((byte)0, (byte)102, (byte)204).AsDefinedChartColor(),
                    Color.FromRgb((byte)51, (byte)153, (byte)0).AsDefinedChartColor(),
                    Color.FromRgb((byte)153, (byte)102, (byte)51).AsDefinedChartColor(),
                    Color.FromRgb((byte)255, (byte)153, (byte)0).AsDefinedChartColor(),
                    Color.FromRgb((byte)100, (byte)100, (byte)100).AsDefinedChartColor(),
                    Color.FromRgb((byte)255, (byte)0, (byte)255).AsDefinedChartColor(),
                    Color.FromRgb((byte)0, (byte)153, (byte)153).AsDefinedChartColor(),
                    Color.FromRgb((byte)218, (byte)230, (byte)150).AsDefinedChartColor(),
                    Color.FromRgb((byte)0, (byte)0, (byte)0).AsDefinedChartColor(),
                    Color.FromRgb((byte)255, (byte)0, (byte)0).AsDefinedChartColor(),
                    Color.FromRgb((byte)153, (byte)0, (byte)0).AsDefinedChartColor()
                }, new PropertyChangedCallback(OnColorPaletteChanged)));

            ColorDataProperty = DependencyProperty.Register("ColorData", typeof(ChartColorData), typeof(ChartColorPicker),
                new FrameworkPropertyMetadata(Color.FromRgb(0, (byte)174, (byte)239).AsAutomaticChartColor(), new PropertyChangedCallback(onColorDataChanged), new CoerceValueCallback(onCoerceColorData))
                { BindsTwoWayByDefault = true, AffectsRender = true }
                );

            // Changing this flag re-coerces ColorData, so an automatic value turns into a defined
            // one when the flag is off.
            AllowAutomaticColorProperty = DependencyProperty.Register("AllowAutomaticColor", typeof(bool), typeof(ChartColorPicker),
                new PropertyMetadata(true, new PropertyChangedCallback(OnAllowAutomaticChanged)));

            AllowNoColorProperty = DependencyProperty.Register("AllowNoColor", typeof(bool), typeof(ChartColorPicker),
                new PropertyMetadata(false));

            AllowMoreColorsProperty = DependencyProperty.Register("AllowMoreColors", typeof(bool), typeof(ChartColorPicker),
                new PropertyMetadata(true));

            DefaultStyleKeyProperty.OverrideMetadata(typeof(ChartColorPicker), new FrameworkPropertyMetadata(typeof(ChartColorPicker)));
            // The control itself does not take focus. Keyboard focus goes to the parts inside its
            // template.
            IsTabStopProperty.OverrideMetadata(typeof(ChartColorPicker), new FrameworkPropertyMetadata(false));
            FocusableProperty.OverrideMetadata(typeof(ChartColorPicker), new FrameworkPropertyMetadata(false));
        }

        /// <summary>
        /// This field initializer creates a dialog that the constructor then replaces.
        /// </summary>
        private winforms.ColorDialog _colorDialog = new System.Windows.Forms.ColorDialog();
        public ChartColorPicker()
            : base()
        {
            _colorDialog = new winforms.ColorDialog();
            // Fills the dialog's custom color boxes from the current palette. The palette change
            // callback only runs when the palette changes, not for the default value.
            _colorDialog.CustomColors = ColorPalette.Select(cd => cd.AsBGRInteger()).ToArray();
        }

        public Color AutomaticColor
        {
            get { return (Color)GetValue(AutomaticColorProperty); }
            set { SetValue(AutomaticColorProperty, value); }
        }

        /// <summary>
        /// Keeps an automatic ColorData in step with AutomaticColor. Defined colors and "no color"
        /// (null) are left as they are.
        /// </summary>
        private static void OnAutomaticColorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ChartColorPicker picker = d as ChartColorPicker;
            Color newColor = (Color)e.NewValue;

            if (picker == null) return;
            if (picker.ColorData != null && picker.ColorData.IsAutomatic)
            {
                // A new instance is assigned. Coercion then replaces it with AutomaticColor in any
                // case, or with a defined color if automatic is not allowed.
                picker.ColorData = newColor.AsAutomaticChartColor();
            }
            // else if the color is definitive, we don't do anything because it's already
            // the right color.
            // else if the color mode is none, we don't have a color to change
        }
        public IEnumerable<ChartColorData> ColorPalette
        {
            get { return (IEnumerable<ChartColorData>)GetValue(ColorPaletteProperty); }
            set { SetValue(ColorPaletteProperty, value); }
        }

        private static void OnColorPaletteChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ChartColorPicker picker = d as ChartColorPicker;
            if (picker != null)
            {
                // Sets FullOpen so the dialog opens with the custom color section shown.
                picker._colorDialog.FullOpen = true;
                if (picker.ColorPalette != null)
                {
                    picker._colorDialog.CustomColors = picker.ColorPalette.Select(cd => cd.AsBGRInteger()).ToArray();
                }
                else
                {
                    // A null palette clears the dialog's custom colors.
                    picker._colorDialog.CustomColors = null;
                }
            }
        }

        public static readonly DependencyProperty ColorDataProperty;
        public ChartColorData ColorData
        {
            get { return (ChartColorData)GetValue(ColorDataProperty); }
            set { SetValue(ColorDataProperty, value); }
        }
        /// <summary>
        /// Coercion runs on every assignment of ColorData. An automatic value is rebuilt from
        /// AutomaticColor, and any color it carried is ignored unless automatic is not allowed.
        /// </summary>
        private static object onCoerceColorData(DependencyObject d, object baseValue)
        {
            ChartColorPicker picker = d as ChartColorPicker;
            ChartColorData data = baseValue as ChartColorData;

            if (picker != null && data != null && data.IsAutomatic)
            {
                // Color automatic with properties not set to allow it
                if (!picker.AllowAutomaticColor)
                {
                    // Convert to a defined color using automatic color
                    return data.Color.AsDefinedChartColor();
                }
                else
                {
                    // We need to update the definitive which we are
                    // using for automatic color to match the color of the chart's
                    // automatic color (if different)
                    return picker.AutomaticColor.AsAutomaticChartColor();
                }
            }

            // Null, meaning "no color", and defined colors pass through unchanged.
            return baseValue;
        }
        private static void onColorDataChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ChartColorPicker picker = d as ChartColorPicker;
            ChartColorData colorData = e.NewValue as ChartColorData;

            if (picker != null)
            {
                picker.UpdateUIFromColorData(colorData);
            }
        }

        /// <summary>
        /// Null means "no color". Each template part is null-checked because this can run before
        /// the template is applied or with parts missing.
        /// </summary>
        private void UpdateUIFromColorData(ChartColorData data)
        {
            if (data == null)
            {
                if (_auto != null)
                {
                    _auto.IsChecked = false;
                }
                if (_noColor != null)
                {
                    _noColor.IsChecked = true;
                }
                if (_palette != null)
                {
                    _palette.SelectedItem = null;
                }
            }
            else if (data is AutomaticChartColor)
            {
                if (_auto != null)
                {
                    _auto.IsChecked = true;
                }
                if (_noColor != null)
                {
                    _noColor.IsChecked = false;
                }
                if (_palette != null)
                {
                    _palette.SelectedItem = null;
                }
            }
            else if (data is DefinedChartColor)
            {
                if (_auto != null)
                {
                    _auto.IsChecked = false;
                }
                if (_noColor != null)
                {
                    _noColor.IsChecked = false;
                }
                if (_palette != null)
                {
                    // Matches by color value, so a palette entry equal to the color is selected.
                    // If none matches, the selection is cleared.
                    _palette.SelectedItem = _palette.ItemsSource
                        .OfType<ChartColorData>()
                        .FirstOrDefault(cd => Color.Equals(cd.Color, data.Color));
                    // Select the chosen color from the list, if it's in there
                }

            }
        }

        public static readonly DependencyProperty AllowAutomaticColorProperty;
        public bool AllowAutomaticColor
        {
            get { return (bool)GetValue(AllowAutomaticColorProperty); }
            set { SetValue(AllowAutomaticColorProperty, value); }
        }

        private static void OnAllowAutomaticChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            // Re-runs onCoerceColorData against the current base value.
            sender.CoerceValue(ColorDataProperty);
        }

        public static readonly DependencyProperty AllowNoColorProperty;
        public bool AllowNoColor
        {
            get { return (bool)GetValue(AllowNoColorProperty); }
            set { SetValue(AllowNoColorProperty, value); }
        }

        public static readonly DependencyProperty AllowMoreColorsProperty;

        public bool AllowMoreColors
        {
            get { return (bool)GetValue(AllowMoreColorsProperty); }
            set { SetValue(AllowMoreColorsProperty, value); }
        }


        private SplitButton _split;
        private ToggleButton _auto;
        private ListBox _palette;
        private Button _more;
        private ToggleButton _noColor;
        /// <summary>
        /// Detaches handlers from the old template parts before fetching new ones, so re-templating
        /// does not fire a handler twice.
        /// </summary>
        public override void OnApplyTemplate()
        {
            if (_noColor != null)
            {
                _noColor.Click -= noColor_Click;
            }
            if (_more != null)
            {
                _more.Click -= more_Click;
            }
            if (_palette != null)
            {
                _palette.SelectionChanged -= palette_SelectionChanged;
            }
            if (_auto != null)
            {
                _auto.Click -= auto_Click;
            }

            _split = GetTemplateChild("PART_Split") as SplitButton;
            _auto = GetTemplateChild("PART_Auto") as ToggleButton;
            _palette = GetTemplateChild("PART_Palette") as ListBox;
            _more = GetTemplateChild("PART_More") as Button;
            _noColor = GetTemplateChild("PART_NoColor") as ToggleButton;

            if (_auto != null)
            {
                _auto.Click += auto_Click;
            }
            if (_palette != null)
            {
                _palette.SelectionChanged += palette_SelectionChanged;
            }
            if (_more != null)
            {
                _more.Click += more_Click;
            }
            if (_noColor != null)
            {
                _noColor.Click += noColor_Click;
            }

            // if the actual button is clicked rather than the caret,
            // open the dropdown
            if (_split != null)
            {
                // This handler is never detached before it is attached again.
                _split.Click += split_Click;
            }

            // Syncs the new parts to the current ColorData, which may have been set before the
            // template existed.
            UpdateUIFromColorData(ColorData);


        }

        private void split_Click(object sender, RoutedEventArgs e)
        {
            // Clicks from nested content bubble up here. The dropdown opens only for a click on
            // the button itself.
            if (e.OriginalSource == _split)
            {
                _split.IsOpen = true;
            }
        }

        private void noColor_Click(object sender, RoutedEventArgs e)
        {
            // Null is the stored form of "no color". The checked state is set again because a
            // toggle click flips it, and the value may not have changed.
            ColorData = null;
            _noColor.IsChecked = true;
            closeSplit();
        }
        private void closeSplit()
        {
            if (_split != null)
            {
                _split.IsOpen = false;
            }
        }
        private void auto_Click(object sender, RoutedEventArgs e)
        {
            ColorData = AutomaticColor.AsAutomaticChartColor();
            closeSplit();
        }

        private void palette_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            // A null selection arises when UpdateUIFromColorData clears the list, and it must not
            // overwrite ColorData.
            if (_palette.SelectedItem != null)
            {
                ColorData = (ChartColorData)_palette.SelectedItem;
            }
            closeSplit();
        }

        /// <summary>
        /// Shows the color dialog. If the dialog returns OK,
        /// updates the current selected color, mode, and updates
        /// the palette.
        /// </summary>
        private void more_Click(object sender, RoutedEventArgs e)
        {
            // Seeds the dialog with the current color, or with the first palette color when the
            // value is "no color".
            Color? c = null;
            if (ColorData != null)
            {
                c = ColorData.Color;
            }
            else if (ColorPalette != null && ColorPalette.Any())
            {
                c = ColorPalette.First().Color;
            }
            if (c.HasValue)
            {
                _colorDialog.Color = System.Drawing.Color.FromArgb(c.Value.R, c.Value.G, c.Value.B);
            }

            // If the dialog is cancelled, ColorData stays as it is and the dropdown stays open.
            if (_colorDialog.ShowDialog() == winforms.DialogResult.OK)
            {
                // Keeps the alpha value returned by the dialog.
                Color color = new Color()
                {
                    A = _colorDialog.Color.A,
                    B = _colorDialog.Color.B,
                    G = _colorDialog.Color.G,
                    R = _colorDialog.Color.R
                };
                ColorData = color.AsDefinedChartColor();
                // Always raise out the arbitrary color as the DefinedChartColor. This
                // will push out the definite color to be applied to the series color (or 
                // separator color) the next time the mode changes. Why? Because this control
                // is designed to allow us to easily change the mode of a series color without
                // loosing the form.
                closeSplit();
            }
        }
    }


}
