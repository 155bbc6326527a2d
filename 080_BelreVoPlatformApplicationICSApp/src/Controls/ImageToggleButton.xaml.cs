using System.Windows;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>
    /// control for toggle buttons with image state that are used in the tab group dashboard
    /// </summary>
    public partial class ImageToggleButton
    {
        /// <summary>
        /// constructor
        /// </summary>
        public ImageToggleButton()
            : base()
        {
            // Derives from ToggleButton through the XAML root element, which also declares this
            // partial class.
            this.InitializeComponent();
        }

        /// <summary>
        /// gets or sets whether to use the disable style image
        /// </summary>
        public bool UseDisabledStyle
        {
            get { return (bool)GetValue(UseDisabledStyleProperty); }
            set { SetValue(UseDisabledStyleProperty, value); }
        }

        /// <summary>
        /// gets or sets the current image source of this widget
        /// </summary>
        public ImageSource Source
        {
            get { return (ImageSource)GetValue(SourceProperty); }
            set { SetValue(SourceProperty, value); }
        }

        /// <summary>
        /// gets or sets the mouse over image source of this widget
        /// </summary>
        public ImageSource MouseOverSource
        {
            get { return (ImageSource)GetValue(MouseOverSourceProperty); }
            set { SetValue(MouseOverSourceProperty, value); }
        }

        /// <summary>
        /// gets or sets the disabled image source of this widget
        /// </summary>
        public ImageSource DisabledSource
        {
            get { return (ImageSource)GetValue(DisabledSourceProperty); }
            set { SetValue(DisabledSourceProperty, value); }
        }
        
        // called when an images source property was changed
        private static void OnImageChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            // Works the same way as ImageButton: a new image source is frozen when it can be, and
            // null is skipped.
            var imageSource = (ImageSource)e.NewValue;
            if (imageSource != null && imageSource.CanFreeze)
            {
                imageSource.Freeze();
            }
        }

        // dependency property registrations

        public static readonly DependencyProperty UseDisabledStyleProperty =
            DependencyProperty.Register("UseDisabledStyle", typeof(bool), typeof(ImageToggleButton));

        /// <summary>
        /// These registrations are owned by ImageToggleButton, so its properties are separate from
        /// those on ImageButton even though the names match.
        /// </summary>
        public static readonly DependencyProperty SourceProperty =
            DependencyProperty.Register("Source", typeof(ImageSource), typeof(ImageToggleButton),
                new PropertyMetadata(OnImageChanged));

        public static readonly DependencyProperty MouseOverSourceProperty =
            DependencyProperty.Register("MouseOverSource", typeof(ImageSource), typeof(ImageToggleButton),
                new PropertyMetadata(OnImageChanged));

        public static readonly DependencyProperty DisabledSourceProperty =
            DependencyProperty.Register("DisabledSource", typeof(ImageSource), typeof(ImageToggleButton),
                new PropertyMetadata(OnImageChanged));
    }
}
