using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interactivity;
using log4net;

namespace BelreVo.Platform.Application.ICS.Application.Svg
{
    /// <summary>
    /// Behavior to load svg drawings into an Image rather than the default of bitmap images.
    /// </summary>
    public class SvgImageBehavior : Behavior<Image>
    {
        #region Private Fields

        /// <summary>
        /// Passed to the helper functions so load failures are logged under this behavior's type.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(SvgImageBehavior));

        #endregion //Private Fields

        #region SvgSourcePath Property

        /// <summary>
        /// String path to the svg file to load.
        /// </summary>
        public string SvgSourcePath { get { return (string)GetValue(SvgSourcePathProperty); } set { SetValue(SvgSourcePathProperty, value); } }
        public static readonly DependencyProperty SvgSourcePathProperty =
            DependencyProperty.Register("SvgSourcePath",
                                        typeof(string),
                                        typeof(SvgImageBehavior),
                                        new PropertyMetadata(null, SourcePathChanged)); // Initial value is null just so it's not ambiguious.

        #endregion //SvgSourcePath Property

        #region SvgSourceUri Property

        /// <summary>
        /// Uri pointing to an svg file to load.
        /// </summary>
        public Uri SvgSourceUri { get { return (Uri)GetValue(SvgSourceUriProperty); } set { SetValue(SvgSourceUriProperty, value); } }
        public static readonly DependencyProperty SvgSourceUriProperty =
            DependencyProperty.Register("SvgSourceUri",
                                        typeof(Uri),
                                        typeof(SvgImageBehavior),
                                        new PropertyMetadata(null, SourceUriChanged)); // Initial value is null just so it's not ambiguious.

        #endregion //SvgSourceUri Property

        #region Private Methods

        /// <summary>
        /// When the string path is changed on the image load the path into the image.
        /// </summary>
        /// <param name="d">DependencyObject that was changed.</param>
        /// <param name="e">Arguments passed for changed event.</param>
        private static void SourcePathChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            SvgImageBehavior behavior = d as SvgImageBehavior;

            // Changes before the behavior is attached are ignored here and picked up in
            // OnAttached; a null new value leaves the current image unchanged.
            if(behavior != null && behavior.AssociatedObject != null && e.NewValue != null && e.NewValue is string)
            {
                SetImageSource(behavior.AssociatedObject, (string)e.NewValue);
            }
        }

        /// <summary>
        /// When the Uri is changed on the image load the uri into the image source.
        /// </summary>
        /// <param name="d">DependencyObject that was changed.</param>
        /// <param name="e">Arguments passed for changed event.</param>
        private static void SourceUriChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            SvgImageBehavior behavior = d as SvgImageBehavior;

            // Same guard as for the path: no image yet, or a cleared uri, means nothing is loaded.
            if(behavior != null && behavior.AssociatedObject != null && e.NewValue != null && e.NewValue is Uri)
            {
                SetImageSource(behavior.AssociatedObject, (Uri)e.NewValue);
            }
        }

        #endregion //Private Methods

        #region Behavior Methods

        /// <summary>
        /// Load the source for the image if it is set on startup.
        /// </summary>
        protected override void OnAttached()
        {
            base.OnAttached();

            // The path takes precedence; the uri is only used when no path is set.
            if(SvgSourcePath != null)
            {
                SetImageSource(AssociatedObject, SvgSourcePath);
            }
            else if(SvgSourceUri != null)
            {
                SetImageSource(AssociatedObject, SvgSourceUri);
            }
        }

        #endregion //Behavior Methods

        #region Utility Methods
        
        private static void SetImageSource(Image image, Uri uri)
        {
            System.Diagnostics.Contracts.Contract.Requires(image != null);
            System.Diagnostics.Contracts.Contract.Requires(uri != null);

            System.Windows.Media.ImageSource source = SvgHelperFunctions.GetImageSource(uri, Log);

            // A failed load keeps whatever source the image already had instead of clearing it.
            if(source != null)
            {
                image.Source = source;
            }
        }

        private static void SetImageSource(Image image, string path)
        {
            System.Diagnostics.Contracts.Contract.Requires(image != null);

            System.Windows.Media.ImageSource source = SvgHelperFunctions.GetImageSource(path, Log);

            // Same as for uris: on failure the previous source stays.
            if(source != null)
            {
                image.Source = source;
            }
        }

        #endregion //Uility Methods
    }
}
