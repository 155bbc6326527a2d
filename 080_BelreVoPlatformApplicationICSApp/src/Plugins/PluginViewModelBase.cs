/*
 * Gives plugin view models a ViewModelEvent that derived classes raise through
 * RaiseViewModelEvent, and an overridable Dispose that does nothing by default.
 */
using System;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;

namespace BelreVo.Platform.Application.ICS.Application.Plugins
{
    /// <summary>
    /// Base class for view model used by ICS plugins.
    /// </summary>
    public abstract class PluginViewModelBase : ViewModelBase
    {
        public event EventHandler<ViewModelEventArgs> ViewModelEvent;

        /// <summary>
        /// This is a public delegate field, not an event, so any code holding the view model can
        /// replace it.
        /// </summary>
        public EventHandler<ProcessorEventArgs> HandleProcessorEvent;

        public virtual void Dispose()
        { }

        protected void RaiseViewModelEvent(object source, ViewModelEventArgs e)
        {
            if (ViewModelEvent != null)
            {
                ViewModelEvent(source, e);
            }
        }

        protected PluginViewModelBase(IServiceProvider services)
            : base(services)
        { }
    }
}
