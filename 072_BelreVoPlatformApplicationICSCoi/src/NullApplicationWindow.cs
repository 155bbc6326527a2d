using System;

using System.Diagnostics.Contracts;
using System.Windows;

using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;


namespace BelreVo.Platform.Application.ICS.Coi
{
    /// <summary>
    /// A no-op application for headless execution.
    /// </summary>
    internal class NullApplicationWindow : ObservableBase, IApplicationWindow
    {
        /// <summary>
        /// Backing field for the <see cref="Width" /> property.
        /// </summary>
        private double _width;

        /// <summary>
        /// Backing field for the <see cref="Height" /> property.
        /// </summary>
        private double _height;

        /// <summary>
        /// Backing field for the <see cref="Title" /> property.
        /// </summary>
        private string _title;

        /// <summary>
        /// Backing field for the <see cref="ToolbarVisible" /> property.
        /// </summary>
        private bool _toolbarVisible;

        /// <summary>
        /// Gets a handle for the application's main window.
        /// </summary>
        public IntPtr Handle
        {
            // There is no native window, so callers receive IntPtr.Zero and must not use it as a
            // parent handle.
            get { return IntPtr.Zero; }
        }

        /// <summary>
        /// Gets or sets the width of the window.
        /// </summary>
        /// <value>
        /// The width of the window, in pixels.
        /// </value>
        public double Width
        {
            get
            {
                return _width;
            }
            set
            {
                // Size and title are kept and raise change notifications, so bindings behave as
                // they would with a real window even though nothing is displayed.
                SetProperty(ref _width, value: value);
            }
        }

        /// <summary>
        /// Gets or sets the height of the window.
        /// </summary>
        /// <value>The height of the window, in pixels.</value>
        public double Height
        {
            get { return _height; }
            set { SetProperty(ref _height, value: value); }
        }

        /// <summary>
        /// Gets or sets the title of the window.
        /// </summary>
        /// <value>The title of the window.</value>
        public string Title
        {
            get { return _title; }
            set { SetProperty(ref _title, value: value); }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the toolbar is visible in the
        /// UI.
        /// </summary>
        /// <value>
        ///   <c>true</c> if the toolbar is visible; otherwise, <c>false</c>.
        /// </value>
        public bool ToolbarVisible
        {
            get { return _toolbarVisible; }
            set { SetProperty(ref _toolbarVisible, value: value); }
        }

        /// <summary>
        /// Raised when the window is activated.
        /// </summary>
        /// <remarks>
        /// This is used for coordinate between modal Office dialog boxes and
        /// ICS.
        /// </remarks>
        public event EventHandler Activated
        {
            // With no window there is nothing to activate, so handlers are discarded and never
            // raised. Subscribers are not retained either.
            add { }
            remove { }
        }

        /// <summary>
        /// Raised when the window is deactivated.
        /// </summary>
        /// <remarks>
        /// This is used for coordinate between modal Office dialog boxes and
        /// ICS.
        /// </remarks>
        public event EventHandler Deactivated
        {
            add { }
            remove { }
        }

        /// <summary>
        /// Prepares the application window for reparenting into a different
        /// window.
        /// </summary>
        /// <param name="window">
        /// The window the application is reparenting into.
        /// </param>
        /// <remarks>
        /// This needs to setup the newly parented window to handle input
        /// dispatch to the application, which is normally done in the framework
        /// Shell.
        /// </remarks>
        public void ReparentWindow(Window window)
        {
            // Only the precondition is checked. A headless shell has no input routing to set up.
            Contract.Requires(window != null);
        }
    }
}
