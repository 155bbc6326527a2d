/*
 * A radio button that only carries three bindable values for styles and templates to use: a hotkey
 * text, a help text and a bitmap icon. Nothing in the class reads them or adds behaviour, so
 * selection and grouping are those of a plain RadioButton. All three default to null, so a
 * template that shows them has to cope with unset values.
 */
using System.Windows;
using System.Windows.Media.Imaging;

using Color = System.Windows.Media.Color;
namespace BelreVo.SDM.WPF.Controls.General
{
    public class ExportOptionRadioButton : System.Windows.Controls.RadioButton
    {
        public static readonly DependencyProperty HotkeyStringProperty =
            DependencyProperty.Register("HotkeyString", typeof(string), typeof(ExportOptionRadioButton), new PropertyMetadata(default(string)));

        public string HotkeyString
        {
            get { return (string)GetValue(HotkeyStringProperty); }
            set { SetValue(HotkeyStringProperty, value); }
        }

        public static readonly DependencyProperty HelpStringProperty =
            DependencyProperty.Register("HelpString", typeof(string), typeof(ExportOptionRadioButton), new PropertyMetadata(default(string)));

        public string HelpString
        {
            get { return (string)GetValue(HelpStringProperty); }
            set { SetValue(HelpStringProperty, value); }
        }

        public static readonly DependencyProperty IconProperty =
            DependencyProperty.Register("Icon", typeof(BitmapImage), typeof(ExportOptionRadioButton), new PropertyMetadata(default(BitmapImage)));

        public BitmapImage Icon
        {
            get { return (BitmapImage)GetValue(IconProperty); }
            set { SetValue(IconProperty, value); }
        }
    }
}
