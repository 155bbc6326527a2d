/*
 * A button that exposes a single image, ActiveSource, chosen from a normal image and up to three
 * state images. Any change to mouse-over, pressed, enabled or focus state, or to any source or Use
 * property, reaches OnPropertyChanged, which recomputes ActiveSource. A state image applies only
 * when it is set and its Use flag allows it. Later checks override earlier ones, so disabled wins
 * over pressed, pressed over mouse-over, and mouse-over over the normal Source.
 */
namespace BelreVo.Platform.Presentation
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Media;

    /// <summary>
    /// Defines a button that holds an image that changes appearance for button states.
    /// </summary>
    public class ImageButton : Button
    {
        /// <summary>
        /// The private key is the only way to write ActiveSource. Outside code can read it through
        /// ActiveSourceProperty but cannot set it.
        /// </summary>
        private static readonly DependencyPropertyKey ActiveSourcePropertyKey;
        public static readonly DependencyProperty ActiveSourceProperty;
        public static readonly DependencyProperty SourceProperty;
        public static readonly DependencyProperty MouseOverSourceProperty;
        public static readonly DependencyProperty PressedSourceProperty;
        public static readonly DependencyProperty DisabledSourceProperty;
        /// <summary>
        /// The three Use flags default to true, so a state image takes effect as soon as it is
        /// assigned.
        /// </summary>
        public static readonly DependencyProperty UsePressedSourceProperty;
        public static readonly DependencyProperty UseMouseOverSourceProperty;
        public static readonly DependencyProperty UseDisabledSourceProperty;

        public ImageButton()
        {
        }

        /// <summary>
        /// Initializes the <see cref="ImageButton"/> class.
        /// </summary>
        static ImageButton()
        {
            // AffectsMeasure makes layout re-measure whenever the active image changes, because
            // the new image may have a different size.
            ActiveSourcePropertyKey = DependencyProperty.RegisterReadOnly(
                "ActiveSource",
                typeof(ImageSource),
                typeof(ImageButton),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsMeasure));

            ActiveSourceProperty = ActiveSourcePropertyKey.DependencyProperty;
            // The source properties are registered without metadata, so each one defaults to null
            // until it is assigned.
            SourceProperty = DependencyProperty.Register("Source", typeof(ImageSource), typeof(ImageButton));
            MouseOverSourceProperty = DependencyProperty.Register("MouseOverSource", typeof(ImageSource), typeof(ImageButton));

            PressedSourceProperty = DependencyProperty.Register("PressedSource", typeof(ImageSource), typeof(ImageButton));
            DisabledSourceProperty = DependencyProperty.Register("DisabledSource", typeof(ImageSource), typeof(ImageButton));
            UsePressedSourceProperty = DependencyProperty.Register("UsePressedSource", typeof(bool), typeof(ImageButton), new PropertyMetadata(true));
            UseMouseOverSourceProperty = DependencyProperty.Register("UseMouseOverSource", typeof(bool), typeof(ImageButton), new PropertyMetadata(true));
            UseDisabledSourceProperty = DependencyProperty.Register("UseDisabledSource", typeof(bool), typeof(ImageButton), new PropertyMetadata(true));

            // Points the default-style lookup at this type instead of Button, so a theme style
            // keyed to ImageButton is the one applied.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ImageButton), new FrameworkPropertyMetadata(typeof(ImageButton)));
        }

        /// <summary>
        /// Starts from Source and lets each later matching state overwrite it. For example, when
        /// pressed while hovered with both images set, the result is PressedSource. If a state is
        /// active but its image is null or its Use flag is false, the earlier choice stays.
        /// </summary>
        private void ResolveActiveSource()
        {
            var source = this.Source;

            if (this.IsMouseOver && this.IsMouseOverSourceEnabled)
            {
                source = this.MouseOverSource;
            }

            if (this.IsPressed && this.IsPressedSourceEnabled)
            {
                source = this.PressedSource;
            }

            if (!this.IsEnabled && this.IsDisabledSourceEnabled)
            {
                source = this.DisabledSource;
            }

            // Written through the private setter, which has to go through the read-only key.
            ActiveSource = source;
        }

        /// <summary>
        /// Detects a change in properties.
        /// </summary>
        /// <param name="e">The e.</param>
        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);

            // Each branch recomputes ActiveSource. Every value that ResolveActiveSource reads has
            // a branch here, so a new input to the resolver also needs a branch.
            if (e.Property == IsMouseOverProperty)
            {
                this.ResolveActiveSource();
            }
            else if (e.Property == ButtonBase.IsPressedProperty)
            {
                this.ResolveActiveSource();
            }
            else if (e.Property == UIElement.IsEnabledProperty)
            {
                this.ResolveActiveSource();
            }
            else if (e.Property == UIElement.IsFocusedProperty)
            {
                this.ResolveActiveSource();
            }
            else if (e.Property == SourceProperty)
            {
                this.ResolveActiveSource();
            }
            else if (e.Property == MouseOverSourceProperty)
            {
                this.ResolveActiveSource();
            }
            else if (e.Property == PressedSourceProperty)
            {
                this.ResolveActiveSource();
            }
            else if (e.Property == DisabledSourceProperty)
            {
                this.ResolveActiveSource();
            }
            else if (e.Property == UsePressedSourceProperty)
            {
                this.ResolveActiveSource();
            }
            else if (e.Property == UseMouseOverSourceProperty)
            {
                this.ResolveActiveSource();
            }
            else if (e.Property == UseDisabledSourceProperty)
            {
                this.ResolveActiveSource();
            }
        }

        /// <summary>
        /// Represents the image used as the source.
        /// </summary>
        public ImageSource ActiveSource
        {
            get
            {
                return (ImageSource)this.GetValue(ActiveSourceProperty);
            }

            // Private, so only ResolveActiveSource assigns it. The key is required because the
            // property is registered read-only.
            private set
            {
                this.SetValue(ActiveSourcePropertyKey, value);
            }
        }

        /// <summary>
        /// Represents the image used as the normal source.
        /// </summary>
        public ImageSource Source
        {
            get
            {
                return (ImageSource)this.GetValue(SourceProperty);
            }

            set
            {
                 this.SetValue(SourceProperty, value);
            }
        } 

        /// <summary>
        /// Represents the image used as the mouse over source.
        /// </summary>
        public ImageSource MouseOverSource
        {
            get
            {
                return (ImageSource)this.GetValue(MouseOverSourceProperty);
            }

            set
            {
                 this.SetValue(MouseOverSourceProperty, value);
            }
        }

        /// <summary>
        /// Represents the image used as the pressed source.
        /// </summary>
        public ImageSource PressedSource
        {
            get
            {
                return (ImageSource)this.GetValue(PressedSourceProperty);
            }

            set
            {
                 this.SetValue(PressedSourceProperty, value);
            }
        }

        /// <summary>
        /// Represents the image used as the disabled source.
        /// </summary>
        public ImageSource DisabledSource
        {
            get
            {
                return (ImageSource)this.GetValue(DisabledSourceProperty);
            }

            set
            {
                 this.SetValue(DisabledSourceProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether use pressed source.
        /// </summary>
        public bool UsePressedSource
        {
            get
            {
                return (bool)this.GetValue(UsePressedSourceProperty);
            }

            set
            {
                 this.SetValue(UsePressedSourceProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether use mouse over source.
        /// </summary>
        public bool UseMouseOverSource
        {
            get
            {
                return (bool)this.GetValue(UseMouseOverSourceProperty);
            }

            set
            {
                 this.SetValue(UseMouseOverSourceProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether use disabled source.
        /// </summary>
        public bool UseDisabledSource
        {
            get
            {
                return (bool)this.GetValue(UseDisabledSourceProperty);
            }

            set
            {
                 this.SetValue(UseDisabledSourceProperty, value);
            }
        }

        /// <summary>
        /// Gets a value indicating whether is mouse over source enabled.
        /// </summary>
        private bool IsMouseOverSourceEnabled
        {
            // The mouse-over image counts only when it is non-null and UseMouseOverSource is true.
            // The pressed and disabled checks below follow the same rule.
            get { return this.MouseOverSource != null && this.UseMouseOverSource; }
        }

        /// <summary>
        /// Gets a value indicating whether is pressed source enabled.
        /// </summary>
        private bool IsPressedSourceEnabled
        {
            get { return this.PressedSource != null && this.UsePressedSource; }
        }

        /// <summary>
        /// Gets a value indicating whether is disabled source enabled.
        /// </summary>
        private bool IsDisabledSourceEnabled
        {
            get { return this.DisabledSource != null && this.UseDisabledSource; }
        }
    }
}
