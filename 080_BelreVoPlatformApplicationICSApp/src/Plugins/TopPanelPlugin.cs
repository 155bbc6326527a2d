using System;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Services;

namespace BelreVo.Platform.Application.ICS.Application.Plugins
{
    /// <summary>
    /// Base class for all ICS plugins.
    /// Child classes must be the UI portion of the plugin.
    /// </summary>
    public abstract class TopPanelPlugin : UserControl, IDisposable
    {
        /// <summary>
        /// Base for UI controls shown in the top panel. Each plugin supplies its own cleanup and
        /// tracks whether it is activated.
        /// </summary>
        public abstract void Dispose();

        public abstract bool IsActivated { get; set; }
    }
}
