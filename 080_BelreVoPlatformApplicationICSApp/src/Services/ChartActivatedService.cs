/*
 * Forwards the application window's Activated event to two kinds of listeners. Handlers added to
 * ChartActivated are called first, through the _chartActivated store. After them, the single top
 * toolbar registered with AddTopToolbar, if any, is told. Cancel detaches the service from the
 * window and forgets the toolbar, but leaves ChartActivated subscribers in place.
 */
using System;
using System.ComponentModel.Composition;
using BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Interfaces;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    [Export(typeof(IChartActivatedService))]
    [PartCreationPolicy(CreationPolicy.Shared)]
    public class ChartActivatedService : IChartActivatedService, ICancellable
    {
        #region Event

        public event EventHandler ChartActivated
        {
            // Handlers are kept in the WeakAwareEvent store rather than a plain delegate field, so
            // raising goes through _chartActivated.Invoke.
            add => _chartActivated.Add(value);
            remove => _chartActivated.Remove(value);
        }

        #endregion

        #region Private Fields

        private TopToolbarViewModel _chartTopToolbar;
        private readonly IApplicationWindow _applicationWindow;
        private readonly WeakAwareEvent<EventHandler, EventArgs> _chartActivated;

        #endregion

        #region Constructors

        [ImportingConstructor]
        internal ChartActivatedService(IApplicationWindow applicationWindow)
        {
            if (applicationWindow == null) { throw new ArgumentNullException(nameof(applicationWindow)); }

            _applicationWindow = applicationWindow;
            _applicationWindow.Activated += OnActivated;

            // The lambda tells the store how to call each kept handler: with the sender and
            // arguments passed to Invoke.
            _chartActivated = new WeakAwareEvent<EventHandler, EventArgs>((h, s, e) => { h(s, e); });
        }

        #endregion

        #region Methods

        public void OnActivated(object sender, EventArgs e)
        {
            // Subscribers always hear about activation before the toolbar does.
            _chartActivated.Invoke(this, EventArgs.Empty);

            _chartTopToolbar?.OnChartActivated(this);
        }

        public void AddTopToolbar(TopToolbarViewModel topToolbar)
        {
            if (topToolbar == null) { throw new ArgumentNullException(nameof(topToolbar)); }
            // Only one toolbar is held; registering another replaces the previous one silently.
            _chartTopToolbar = topToolbar;
        }

        public void RemoveTopToolbar(TopToolbarViewModel topToolbar)
        {
            if (topToolbar == null) { throw new ArgumentNullException(nameof(topToolbar)); }
            // Removing when nothing is registered is a no-op, but removing a different instance
            // than the one held throws.
            if (_chartTopToolbar == null) { return; }
            if (topToolbar != _chartTopToolbar) { throw new InvalidOperationException("incorrect topToolbar"); }

            _chartTopToolbar = null;
        }

        public void Cancel()
        {
            UnhookEvents();
        }

        private void UnhookEvents()
        {
            // After this, window activations no longer reach OnActivated.
            _applicationWindow.Activated -= OnActivated;

            _chartTopToolbar = null;
        }
        #endregion
    }
}
