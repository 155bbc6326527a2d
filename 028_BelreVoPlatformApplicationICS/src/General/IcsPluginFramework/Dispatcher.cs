/*
 * Defines a two-way event path between plugin view models and processors. A dispatcher raises
 * view-model events only to the processors that list the event's exact type, and processors raise
 * their own events for subscribers to receive. Both event-argument bases are abstract with
 * protected constructors, so only concrete subclasses are passed along.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.General.IcsPluginFramework
{
    public abstract class ViewModelEventArgs : EventArgs
    {
        protected ViewModelEventArgs()
        {
        }
    }

    public abstract class ProcessorEventArgs : EventArgs
    {
        protected ProcessorEventArgs()
        {
        }
    }

    public abstract class Processor
    {
        /// <summary>
        /// Holds the exact runtime types of ViewModelEventArgs this processor accepts.
        /// RaiseViewModelEvent compares e.GetType() against this list, so a subclass of a listed
        /// type is skipped unless it is listed too.
        /// </summary>
        public List<Type> HandledEventTypes = new List<Type>();

        protected Processor()
        {
        }

        public abstract void HandleViewModelEvent(object sender, ViewModelEventArgs e);


        public event EventHandler<ProcessorEventArgs> ProcessorEvent;


        /// <summary>
        /// With no subscribers the call does nothing; otherwise every subscriber runs synchronously
        /// on the caller's thread.
        /// </summary>
        protected void RaiseProcessorEvent(object source, ProcessorEventArgs e)
        {
            if (ProcessorEvent != null)
            {
                ProcessorEvent(source, e);
            }
        }
    }

    public abstract class PluginDispatcher
    {
        public EventHandler<ViewModelEventArgs> HandleViewModelEvent;

        public EventHandler<ProcessorEventArgs> HandleProcessorEvent;

        public event EventHandler<ViewModelEventArgs> ViewModelEvent;

        protected void RaiseViewModelEvent(object source, ViewModelEventArgs e)
        {
            if (ViewModelEvent != null)
            {
                // Invokes subscribers one at a time instead of through the multicast delegate, so
                // each one can be filtered by its processor.
                var invocationList = ViewModelEvent.GetInvocationList();
                foreach (EventHandler<ViewModelEventArgs> invocation in invocationList)
                {

                    // Every subscriber must be an instance method on a Processor, because the
                    // handler's target is cast to Processor to read its accepted types.
                    var processor = (Processor)invocation.Target;
                    if (!processor.HandledEventTypes.Contains(e.GetType())) continue;

                    invocation(source, e);
                }
            }
        }

        public event EventHandler<ProcessorEventArgs> ProcessorEvent;

        /// <summary>
        /// Unlike RaiseViewModelEvent, this forwards to all subscribers without filtering by type.
        /// </summary>
        protected void RaiseProcessorEvent(object source, ProcessorEventArgs e)
        {
            if (ProcessorEvent != null)
            {
                ProcessorEvent(source, e);
            }
        }
    }
}
