/*
 * Implements a WPF color picker that keeps a list of recently chosen colors and opens a Windows
 * Forms color dialog on button click. Choosing a color in the dialog sets CurrentColor. The
 * CurrentColor change callback appends that color to ColorsList, selects it in ColorBox and trims
 * the list to NumElements. CurrentColor binds two-way by default, so colors pushed in from a bound
 * source take the same path. Of the sizing and count properties, only NumElements is read by this
 * code.
 */
namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    using System;
    using System.Collections.ObjectModel;
    using System.ComponentModel;
    using System.Diagnostics.CodeAnalysis;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Forms;
    using System.Windows.Media;

    /// <summary>
    /// Interaction logic for ColorPicker.xaml
    /// </summary>
    public partial class ColorPicker
    {
        /// <summary>
        /// One dialog instance is shared by every ColorPicker, so its last chosen color and its
        /// FullOpen setting carry over from one picker to the next.
        /// </summary>
        private static ColorDialog _colorDialog = new ColorDialog();

        /// <summary>
        /// The default collection is created once at registration, so every picker that never
        /// assigns its own ColorsList adds to and trims the same list.
        /// </summary>
        public static readonly DependencyProperty ColorsListProperty =
            DependencyProperty.Register("ColorsList", typeof(ObservableCollection<Color>), typeof(ColorPicker),
                new FrameworkPropertyMetadata { DefaultValue = new ObservableCollection<Color>() });

        public static readonly DependencyProperty NumElementsProperty =
            DependencyProperty.Register("NumElements", typeof(int), typeof(ColorPicker),
            new FrameworkPropertyMetadata { DefaultValue = 16 }
        );

        public static readonly DependencyProperty ColorPanelMaxWidthProperty =
            DependencyProperty.Register("ColorPanelMaxWidth", typeof(int), typeof(ColorPicker),
            new FrameworkPropertyMetadata { DefaultValue = 160 }
        );

        public static readonly DependencyProperty AutomaticColorProperty =
            DependencyProperty.Register("AutomaticColor", typeof(Color), typeof(ColorPicker),
            new FrameworkPropertyMetadata { DefaultValue = Colors.Transparent }
        );

        public static readonly DependencyProperty ColorPanelElementWidthProperty =
            DependencyProperty.Register("ColorPanelElementWidth", typeof(int), typeof(ColorPicker),
            new FrameworkPropertyMetadata { DefaultValue = 15 }
        );

        public static readonly DependencyProperty ColorPanelElementHeightProperty =
            DependencyProperty.Register("ColorPanelElementHeight", typeof(int), typeof(ColorPicker),
            new FrameworkPropertyMetadata { DefaultValue = 15 }
        );

        public static readonly DependencyProperty ColorPanelElementPaddingProperty =
            DependencyProperty.Register("ColorPanelElementPadding", typeof(int), typeof(ColorPicker),
            new FrameworkPropertyMetadata { DefaultValue = 1 }
        );

        public static readonly DependencyProperty SelectedColorHeightProperty =
            DependencyProperty.Register("SelectedColorHeight", typeof(int), typeof(ColorPicker),
            new FrameworkPropertyMetadata { DefaultValue = 15 }
        );

        public static readonly DependencyProperty SelectedColorWidthProperty =
            DependencyProperty.Register("SelectedColorWidth", typeof(int), typeof(ColorPicker),
            new FrameworkPropertyMetadata { DefaultValue = 15 }
        );

        /// <summary>
        /// WPF runs the change callback only when the new value differs from the old one, so
        /// picking the current color again neither adds nor reselects anything.
        /// </summary>
        public static readonly DependencyProperty CurrentColorProperty =
            DependencyProperty.Register("CurrentColor", typeof(Color), typeof(ColorPicker),
                new FrameworkPropertyMetadata(OnCurrentColorChanged) { BindsTwoWayByDefault = true }
        );

        public ObservableCollection<Color> ColorsList
        {
            get { return (ObservableCollection<Color>)GetValue(ColorsListProperty); }
            set { SetValue(ColorsListProperty, value); }
        }

        [DefaultValue(16)]
        public int NumElements
        {
            get { return (int)GetValue(NumElementsProperty); }
            set { SetValue(NumElementsProperty, value); }
        }

        [DefaultValue(160)]
        public int ColorPanelMaxWidth
        {
            get { return (int)GetValue(ColorPanelMaxWidthProperty); }
            set { SetValue(ColorPanelMaxWidthProperty, value); }
        }

        public Color AutomaticColor
        {
            get { return (Color)GetValue(AutomaticColorProperty); }
            set { SetValue(AutomaticColorProperty, value); }
        }

        [DefaultValue(15)]
        public int ColorPanelElementWidth
        {
            get { return (int)GetValue(ColorPanelElementWidthProperty); }
            set { SetValue(ColorPanelElementWidthProperty, value); }
        }

        [DefaultValue(15)]
        public int ColorPanelElementHeight
        {
            get { return (int)GetValue(ColorPanelElementHeightProperty); }
            set { SetValue(ColorPanelElementHeightProperty, value); }
        }

        [DefaultValue(1)]
        public int ColorPanelElementPadding
        {
            get { return (int)GetValue(ColorPanelElementPaddingProperty); }
            set { SetValue(ColorPanelElementPaddingProperty, value); }
        }

        [DefaultValue(15)]
        public int SelectedColorHeight
        {
            get { return (int)GetValue(SelectedColorHeightProperty); }
            set { SetValue(SelectedColorHeightProperty, value); }
        }

        [DefaultValue(15)]
        public int SelectedColorWidth
        {
            get { return (int)GetValue(SelectedColorWidthProperty); }
            set { SetValue(SelectedColorWidthProperty, value); }
        }

        public Color CurrentColor
        {
            get { return (Color)GetValue(CurrentColorProperty); }
            set { SetValue(CurrentColorProperty, value); }
        }

        private static void OnCurrentColorChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            var colorPicker = (ColorPicker)obj;
            // Don't add transparent colors to the color list
            if (colorPicker.CurrentColor.A == 0)
            {
                // Colors with alpha 0, including default(Color), leave both the list and the
                // ColorBox selection unchanged.
                return;
            }

            // Contains compares colors by value, so a color already in the list is selected but
            // not added a second time.
            if (!colorPicker.ColorsList.Contains(colorPicker.CurrentColor))
            {
                colorPicker.ColorsList.Add(colorPicker.CurrentColor);
            }
            colorPicker.ColorBox.SelectedItem = colorPicker.CurrentColor;
            // Example: with NumElements 16 and 16 stored colors, adding a new one makes 17, so
            // index 15 is removed. That is the entry just before the new color, so the new color
            // stays last. At most one entry is removed per change, and the Count >= 2 check keeps
            // the index from going negative.
            if (colorPicker.ColorsList.Count > colorPicker.NumElements && colorPicker.ColorsList.Count >= 2)
            {
                colorPicker.ColorsList.RemoveAt(colorPicker.ColorsList.Count - 2);
            }
        }

        public ColorPicker()
        {
            // This must run before CurrentColor is set, because the change callback uses ColorBox,
            // which only exists once the XAML content has been loaded.
            InitializeComponent();
            _colorDialog.FullOpen = true;
            // With an empty list this yields default(Color), whose alpha is 0, so no color is
            // added.
            CurrentColor = this.ColorsList.FirstOrDefault();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            if (_colorDialog.ShowDialog() == DialogResult.OK)
            {
                // The dialog returns a System.Drawing color, so its alpha, red, green and blue
                // bytes are copied into a WPF Color. Assigning CurrentColor then runs the change
                // callback. Cancelling the dialog leaves CurrentColor as it was.
                this.CurrentColor = Color.FromArgb(_colorDialog.Color.A, _colorDialog.Color.R, _colorDialog.Color.G, _colorDialog.Color.B);
            }
        }
    }
}
