using System;
using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Represents a type of object which can fire Ole DB changed events in response to SelectionChangedEvents
    /// </summary>
    public interface IContextSelector : IContextHandler
    {
        /// <summary>
        /// Raised with SelectionChangedEventArgs, the same args type the context-changed handlers
        /// receive.
        /// </summary>
        event EventHandler<SelectionChangedEventArgs> ContextSelected;

        /// <summary>
        /// Receives the whole active-object selection change, not a single selection.
        /// </summary>
        void HandleSelectionCollectionChanged(ContextManagerBase contextManager, ActiveObjectsSelectionChangedArgs e);
    }

    public interface IContextHandler
    {
        /// <summary>
        /// Every handler method is passed the manager, so one handler type can serve any manager it
        /// is registered with.
        /// </summary>
        void Register(ContextManagerBase contextManager);

        void Unregister(ContextManagerBase contextManager);
    }

    /// <summary>
    /// Represents a class which listens to the unfiltered ContextChanged events
    /// </summary>
    public interface IUnfilteredContextChangedHandler : IContextHandler
    {
        void HandleUnfilteredContextChanged(ContextManagerBase contextManager, SelectionChangedEventArgs e);
    }

    public interface IContextChangedHandler : IContextHandler
    {
        /// <summary>
        /// Filtered counterpart of IUnfilteredContextChangedHandler; both receive the same args
        /// type.
        /// </summary>
        void HandleContextChanged(ContextManagerBase contextManager, SelectionChangedEventArgs e);
    }

    /// <summary>
    /// Represet a class which can handle context changes in Firefly Mode.
    /// </summary>
    public interface IContextConnectionChangedHandler : IContextHandler
    {
        void HandleConnectionStatusChanged(ContextManagerBase contextManager, ConnectionStatusChangedEventArgs e);
    }

    /// <summary>
    /// Represents a class which listens to CoiEventFired events
    /// </summary>
    public interface IContextCoiEventHandler : IContextHandler
    {
        void HandleCoiEventFired(ContextManagerBase contextManager, UnhandledActionIDEventArgs e);
    }
}
