using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>
    /// Default style button used to provide an ICS stylified button.  The primary used is <see cref="TabGroup"/>,
    /// which uses it for maximize/restore button state as well as breadcrumb buttons.
    /// </summary>
    /// <remarks>
    /// This is a normal button, designed primarily as a template for an actual button type.  See
    /// <see cref="TabGroup"/> for a practical example of how it can be subclassed.
    /// </remarks>
    /// <example>
    /// A minimal image button with all possible state images configured.
    /// <code lang="xml"><![CDATA[
    /// <cntrl:ImageButton
    ///     x:Class="BelreVo.Platform.Applications.ICS.Core.TabGroupButton"
    ///     xmlns="http://schemas.microsoft.com/winfx/2006/xaml/presentation"
    ///     xmlns:x="http://schemas.microsoft.com/winfx/2006/xaml"
    ///     xmlns:cntrl="BelreVo.Platform.Application.ICS.Application.Controls"
    ///     Source="{StaticResource {uri:AssetUri TabGroup/imgTabGroupMaximize.png}}"
    ///     MouseOverSource="{StaticResource {uri:AssetUri TabGroup/imgTabGroupMaximize_hover.png}}"
    ///     DisabledSource="{StaticResource {uri:AssetUri TabGroup/imgTabGroupMaximize_disable.png}}" />
    /// ]]></code>
    /// This requires that all state images be the same size (as that is the size of the button
    /// rendered).  Note that all state images for <code>ImageButton</code> are optional.
    /// </example>
    public partial class ImageButton : Button
    {
        /// <summary>
        /// Construct a <code>ImageButton</code>.
        /// </summary>
        public ImageButton()
            : base()
        {
            // Every image property is optional, so any of them may be null; the template decides
            // which one is shown for the current state.
            this.InitializeComponent();
        }

        /// <summary>
        /// Gets or sets whether to use the disable style image.
        /// </summary>
        /// <remarks>
        /// <para>
        /// The primary need for this property is in the event that a button
        /// cannot really be disabled, as you must have the normal image.  In
        /// this case, we use the <code>UseDisabledStyle</code> property, and
        /// in the event it's set to <see langword="true"/>, we use what would
        /// normally be the disabled style image.
        /// </para>
        /// </remarks>
        public bool UseDisabledStyle
        {
            get { return (bool)GetValue(UseDisabledStyleProperty); }
            set { SetValue(UseDisabledStyleProperty, value); }
        }

        /// <summary>
        /// Gets or sets the current image source of this widget.
        /// </summary>
        public ImageSource Source
        {
            get { return (ImageSource)GetValue(SourceProperty); }
            set { SetValue(SourceProperty, value); }
        }

        /// <summary>
        /// Gets or sets the mouse over image source of this widget.
        /// </summary>
        public ImageSource MouseOverSource
        {
            get { return (ImageSource)GetValue(MouseOverSourceProperty); }
            set { SetValue(MouseOverSourceProperty, value); }
        }

        /// <summary>
        /// Gets or sets the disabled image source of this widget.
        /// </summary>
        public ImageSource DisabledSource
        {
            get { return (ImageSource)GetValue(DisabledSourceProperty); }
            set { SetValue(DisabledSourceProperty, value); }
        }

        /// <summary>
        /// Shared change handler for all three image properties; frozen images are read-only and
        /// can be shared across threads.
        /// </summary>
        private static void OnImageChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            var imageSource = (ImageSource)e.NewValue;
            // The null check comes first because clearing a property passes null. Sources that
            // cannot be frozen, such as ones with animations, are left unfrozen.
            if ((e.NewValue != null) && imageSource.CanFreeze)
            {
                imageSource.Freeze();
            }
        }

        // dependency property registrations

        public static readonly DependencyProperty UseDisabledStyleProperty =
            DependencyProperty.Register("UseDisabledStyle", typeof(bool), typeof(ImageButton));

        /// <summary>
        /// PropertyMetadata here has a change callback but no default value, so each image property
        /// starts as null.
        /// </summary>
        public static readonly DependencyProperty SourceProperty =
            DependencyProperty.Register("Source", typeof(ImageSource), typeof(ImageButton),
                new PropertyMetadata(OnImageChanged));

        public static readonly DependencyProperty MouseOverSourceProperty =
            DependencyProperty.Register("MouseOverSource", typeof(ImageSource), typeof(ImageButton),
                new PropertyMetadata(OnImageChanged));

        public static readonly DependencyProperty DisabledSourceProperty =
            DependencyProperty.Register("DisabledSource", typeof(ImageSource), typeof(ImageButton),
                new PropertyMetadata(OnImageChanged));
    }
}
