/*
 * Lets the user pick a color from a list of recent colors or from a Windows Forms color dialog.
 * The result is exposed as the two-way CurrentColor property. Every change of CurrentColor runs
 * OnCurrentColorChanged. It adds a color whose alpha is not zero to ColorsList, selects it in
 * ColorBox and trims the list to NumElements. Button_Click feeds the dialog's result into
 * CurrentColor, so dialog picks and bound values take the same path. The size and width properties
 * are only stored here and carry no logic in this class.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// Interaction logic for ColorPicker.xaml
    /// </summary>
    public partial class ColorPicker : UserControl
    {
        #region Dependency Properties

        /// <summary>
        /// Each ColorPicker that does not set its own list is given a new collection in its
        /// constructor.
        /// </summary>
        public static readonly DependencyProperty ColorsListProperty =
            DependencyProperty.Register("ColorsList",
            typeof(ObservableCollection<Color>), typeof(ColorPicker),
            new FrameworkPropertyMetadata()
            {
                DefaultValue = new ObservableCollection<Color>(),
            });

        /// <summary>
        /// Upper bound on the length of ColorsList, enforced after each color change in
        /// OnCurrentColorChanged; the default is 16.
        /// </summary>
        public static readonly DependencyProperty NumElementsProperty =
            DependencyProperty.Register("NumElements",
            typeof(Int32), typeof(ColorPicker),
            new FrameworkPropertyMetadata()
            {
                DefaultValue = 16,
            });

        public static readonly DependencyProperty ColorPanelMaxWidthProperty =
            DependencyProperty.Register("ColorPanelMaxWidth",
            typeof(Int32), typeof(ColorPicker),
            new FrameworkPropertyMetadata()
            {
                DefaultValue = 160,
            });

        public static readonly DependencyProperty AutomaticColorProperty =
            DependencyProperty.Register("AutomaticColor",
            typeof(Color), typeof(ColorPicker),
            new FrameworkPropertyMetadata()
            {
                DefaultValue = Colors.Transparent,
            });

        public static readonly DependencyProperty ColorPanelElementSizeProperty =
            DependencyProperty.Register("ColorPanelElementSize",
            typeof(Int32), typeof(ColorPicker),
            new FrameworkPropertyMetadata()
            {
                DefaultValue = 15,
            });

        public static readonly DependencyProperty ColorPanelElementPaddingProperty =
            DependencyProperty.Register("ColorPanelElementPadding",
            typeof(Int32), typeof(ColorPicker),
            new FrameworkPropertyMetadata()
            {
                DefaultValue = 1,
            });

        public static readonly DependencyProperty SelectedColorHeightProperty =
            DependencyProperty.Register("SelectedColorHeight",
            typeof(Int32), typeof(ColorPicker),
            new FrameworkPropertyMetadata()
            {
                DefaultValue = 15,
            });

        public static readonly DependencyProperty SelectedColorWidthProperty =
            DependencyProperty.Register("SelectedColorWidth",
            typeof(Int32), typeof(ColorPicker),
            new FrameworkPropertyMetadata()
            {
                DefaultValue = 15,
            });

        /// <summary>
        /// Two-way by default, so a binding on CurrentColor writes picks from the dialog back to
        /// its source without setting Mode. OnCurrentColorChanged runs only when the value actually
        /// differs from the previous one.
        /// </summary>
        public static readonly DependencyProperty CurrentColorProperty =
            DependencyProperty.Register("CurrentColor",
            typeof(Color), typeof(ColorPicker),
            new FrameworkPropertyMetadata(OnCurrentColorChanged)
            {
                BindsTwoWayByDefault = true
            });

        #endregion

        /// <summary>
        /// Static, so one dialog instance serves every ColorPicker. Each constructor sets FullOpen
        /// on that same instance, and the dialog's Color carries over from one picker's use to the
        /// next.
        /// </summary>
        private static System.Windows.Forms.ColorDialog _colorDialog = new System.Windows.Forms.ColorDialog();

        #region Properties

        public ObservableCollection<Color> ColorsList
        {
            get { return (ObservableCollection<Color>)GetValue(ColorsListProperty); }
            set { SetValue(ColorsListProperty, value); }
        }

        [System.ComponentModel.DefaultValue(16)]
        public int NumElements
        {
            get { return (int)GetValue(NumElementsProperty); }
            set { SetValue(NumElementsProperty, value); }
        }

        [System.ComponentModel.DefaultValue(160)]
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

        [System.ComponentModel.DefaultValue(15)]
        public int ColorPanelElementSize
        {
            get { return (int)GetValue(ColorPanelElementSizeProperty); }
            set { SetValue(ColorPanelElementSizeProperty, value); }
        }

        [System.ComponentModel.DefaultValue(1)]
        public int ColorPanelElementPadding
        {
            get { return (int)GetValue(ColorPanelElementPaddingProperty); }
            set { SetValue(ColorPanelElementPaddingProperty, value); }
        }

        [System.ComponentModel.DefaultValue(15)]
        public int SelectedColorHeight
        {
            get { return (int)GetValue(SelectedColorHeightProperty); }
            set { SetValue(SelectedColorHeightProperty, value); }
        }

        [System.ComponentModel.DefaultValue(15)]
        public int SelectedColorWidth
        {
            get { return (int)GetValue(SelectedColorWidthProperty); }
            set { SetValue(SelectedColorWidthProperty, value); }
        }



        public Color CurrentColor
        {
            get { return (Color)GetValue(CurrentColorProperty); }
            set
            {
                SetValue(CurrentColorProperty, value);
            }
        }

        /// <summary>
        /// Colors with alpha 0, such as default(Color) or Transparent, are ignored entirely: they
        /// are not added, not selected, and the list is not trimmed.
        /// </summary>
        private static void OnCurrentColorChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            var colorPicker = (ColorPicker)obj;
            if (colorPicker.CurrentColor.A != 0)
            {
                // Contains compares by Color equality, so a color already in the list is selected
                // again without growing the list.
                if (!colorPicker.ColorsList.Contains(colorPicker.CurrentColor))
                {
                    colorPicker.ColorsList.Add(colorPicker.CurrentColor);
                }

                colorPicker.ColorBox.SelectedItem = colorPicker.CurrentColor;

                // Trimming removes the entry just before the newest one, keeping the newly added
                // color last. Example: NumElements is 16 and the list holds 16; a new color makes
                // 17, so index 15, the previous last entry, is removed. The Count >= 2 test keeps
                // RemoveAt in range when NumElements is 0 or less.
                if (colorPicker.ColorsList.Count > colorPicker.NumElements && colorPicker.ColorsList.Count >= 2)
                {
                    colorPicker.ColorsList.RemoveAt(colorPicker.ColorsList.Count - 2);
                }
            }
        }

        #endregion

        #region Constructor

        public ColorPicker()
        {
            InitializeComponent();
            _colorDialog.FullOpen = true;
            // SetCurrentValue sets the list without creating a local value, so a ColorsList set in
            // XAML or by a binding after construction still takes over.
            SetCurrentValue(ColorsListProperty, new ObservableCollection<Color>());
            // The list is empty at this point, so FirstOrDefault yields default(Color) with all
            // channels zero. Its alpha of 0 makes OnCurrentColorChanged skip it.
            CurrentColor = ColorsList.FirstOrDefault();

        }

        #endregion

        /// <summary>
        /// Only an OK result changes CurrentColor. The channels are copied one by one from the
        /// dialog's color into a WPF Color, and the assignment triggers OnCurrentColorChanged to
        /// record and select it.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            if (_colorDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                CurrentColor = new Color()
                {
                    A = (byte)_colorDialog.Color.A,
                    B = (byte)_colorDialog.Color.B,
                    G = (byte)_colorDialog.Color.G,
                    R = (byte)_colorDialog.Color.R
                };
            }
        }
    }
}
