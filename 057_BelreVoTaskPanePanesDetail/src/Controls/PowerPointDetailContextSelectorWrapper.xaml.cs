/*
 * Wraps an inner context selector so that it can be placed in a region. Registration,
 * unregistration, context changes, activation and deactivation are all passed straight on to the
 * inner selector. The selector's own events decide whether this wrapper is loaded or unloaded.
 */
using System.Windows;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    public partial class PowerPointDetailContextSelectorWrapper : RegionManagerControlBase, IContextHandler, IContextChangedHandler
    {
        public PowerPointDetailContextSelectorWrapper()
        {
            this.InitializeComponent();
            // Whether the wrapper is loaded follows the inner selector: it loads when the selector
            // reports that it can display its context list and unloads when it reports that it
            // cannot.
            this.InternalSelector.CanDisplayContextList += (sender, args) => this.LoadControl();
            this.InternalSelector.CannotDisplayContextList += (sender, args) => this.UnloadControl();
        }

        /// <inheritdoc />
        public void Register(ContextManagerBase contextManager)
        {
            this.InternalSelector.Register(contextManager);
        }

        /// <inheritdoc />
        public void Unregister(ContextManagerBase contextManager)
        {
            this.InternalSelector.Unregister(contextManager);
        }

        /// <inheritdoc />
        public void HandleContextChanged(ContextManagerBase contextManager, Utilities.Office.SelectionChangedEventArgs e)
        {
            this.InternalSelector.HandleContextChanged(contextManager, e);
        }

        public void Activate()
        {
            this.InternalSelector.Activate();
        }

        public void Deactivate()
        {
            this.InternalSelector.Deactivate();
        }
    }
}
