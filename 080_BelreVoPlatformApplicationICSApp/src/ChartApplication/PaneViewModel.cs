/*
 * Base for panes shown in the window: it exposes title, image, open and enabled state as
 * observable properties created in the constructor. ImageUri is derived from ImageName through
 * Resources.CreateImageUri, so a derived class sets ImageName and the URI follows.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.ChartApplication
{
    /// <summary>
    /// Pane that is displayed on the window.
    /// </summary>
    public abstract class PaneViewModel : ViewModelBase
    {
        #region Properties

        /// <summary>
        /// Names given to CreateProperty and TransformProperty; ImageNamePropertyName is also the
        /// source name that ImageUri is transformed from.
        /// </summary>
        public const string TitlePropertyName = "Title";
        public const string ImageNamePropertyName = "ImageName";
        public const string ImageUriPropertyName = "ImageUri";
        public const string IsOpenPropertyName = "IsOpen";
        public const string IsEnabledPropertyName = "IsEnabled";

        readonly ObservableProperty<string> _Title;
        readonly ObservableProperty<string> _ImageName;
        /// <summary>
        /// Has no setter of its own, since its value comes only from ImageName through the
        /// transform set up in the constructor.
        /// </summary>
        readonly TransformedProperty<string, Uri> _ImageUri;
        readonly ObservableProperty<bool> _IsOpen;
        readonly ObservableProperty<bool> _IsEnabled;

        /// <summary>
        /// Title of the pane.
        /// </summary>
        public string Title
        {
            get { return _Title.Value; }
            protected set { _Title.Value = value; }
        }

        /// <summary>
        /// Name of the image.
        /// </summary>
        protected string ImageName
        {
            get { return _ImageName.Value; }
            set { _ImageName.Value = value; }
        }

        /// <summary>
        /// Uri of the image.
        /// </summary>
        public virtual Uri ImageUri
        {
            get { return _ImageUri.Value; }
        }

        /// <summary>
        /// Flag to indicate if the pane should be open.
        /// </summary>
        public bool IsOpen
        {
            get { return _IsOpen.Value; }
            // Publicly settable, unlike Title and IsEnabled, whose setters are protected.
            set { _IsOpen.Value = value; }

        }

        /// <summary>
        /// Flag to indicate if the pane is enabled.
        /// </summary>
        public bool IsEnabled
        {
            get { return _IsEnabled.Value; }
            protected set { _IsEnabled.Value = value; }
        }
        #endregion

        #region Constructor

        protected PaneViewModel(IServiceProvider services)
            : base(services)
        {
            _Title = CreateProperty<string>(TitlePropertyName);
            _ImageName = CreateProperty<string>(ImageNamePropertyName);
            // Passing ImageNamePropertyName ties the transform to changes of that property, so
            // each new image name is run through Resources.CreateImageUri.
            _ImageUri = TransformProperty<string, Uri>(ImageUriPropertyName, this, Resources.CreateImageUri, ImageNamePropertyName);
            _IsOpen = CreateProperty<bool>(IsOpenPropertyName);
            // IsEnabled alone is given an initial value, true; the other properties are created
            // without one.
            _IsEnabled = CreateProperty<bool>(IsEnabledPropertyName, true);
        }

        #endregion
    }
}
