/*
 * Controls which detail regions appear in a panel. Every view is added to the panel hidden, and
 * the manager subscribes to its LoadToRegion and UnloadFromRegion events. Those events switch the
 * sender's Visibility, raise RegionsUpdated and, under Excel, force a render pass.
 * HasDetailAvailable reports whether any region is showing. Dispose empties the panel and detaches
 * the handlers.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;

namespace BelreVo.TaskPane.Panes.Detail
{
    public class RegionManager : IDisposable
    {
        private readonly Panel _detailContainer;
        private readonly List<RegionManagerControlBase> _views;

        #region Private Fields

        /// <summary>
        /// A no-op whose synchronous invocation at Render priority lets queued work of that
        /// priority or higher, such as layout and rendering, run before Invoke returns.
        /// </summary>
        private Action EmptyDelegate = delegate { };

        #endregion

        #region Constructors

        public RegionManager(List<RegionManagerControlBase> views, Panel detailContainer, ContextManagerBase contextManager)
        {
            _views = views;

            // An empty list is logged but accepted; HasDetailAvailable then always returns false.
            if (_views == null || _views.Count == 0)
            {
                TPLogger.Error("Invalid Children Controls or Number of Children Controls are zero");
            }

            _detailContainer = detailContainer;
            foreach (RegionManagerControlBase regionManagerControl in _views)
            {
                _detailContainer.Children.Add(regionManagerControl);
                // Regions start hidden; only a LoadToRegion event from the control itself makes it
                // visible.
                regionManagerControl.Visibility = Visibility.Collapsed;

                regionManagerControl.LoadToRegion += LoadControl;
                regionManagerControl.UnloadFromRegion += UnloadControl;
            }
        }

        #endregion Constructors

        #region Methods

        public void Refresh()
        {
            // The forced render happens only when the host application reports itself as Excel.
            if (Globals.OfficeAppInfo.Name == "Microsoft Excel")
            {
                _detailContainer.Dispatcher.Invoke(DispatcherPriority.Render, EmptyDelegate);
            }
        }

        public event EventHandler RegionsUpdated;
        /// <summary>
        /// Returns true as soon as one region is visible; DetailControl uses this to decide on its
        /// placeholder text.
        /// </summary>
        public bool HasDetailAvailable()
        {
            foreach (RegionManagerControlBase regionManagerControl in _views)
            {
                if (regionManagerControl.Visibility == Visibility.Visible)
                {
                    return true;
                }
            }
            return false;
        }

        #endregion Methods

        #region Event Handlers

        private void UnloadControl(object sender, EventArgs e)
        {
            // A sender that is not a region control is ignored, and no event is raised.
            RegionManagerControlBase control = sender as RegionManagerControlBase;
            if (control != null)
            {
                control.Visibility = Visibility.Collapsed;

                // Raised after the visibility change, so handlers that call HasDetailAvailable see
                // the new state.
                if (RegionsUpdated != null)
                {
                    RegionsUpdated(this, EventArgs.Empty);
                }
                Refresh();
            }
        }

        private void LoadControl(object sender, EventArgs e)
        {
            RegionManagerControlBase control = sender as RegionManagerControlBase;
            if (control != null)
            {
                control.Visibility = Visibility.Visible;

                if (RegionsUpdated != null)
                {
                    RegionsUpdated(this, EventArgs.Empty);
                }
                Refresh();
            }
        }

        #endregion Event Handlers

        public void Dispose()
        {
            // Removes the regions from the panel, while the view list itself stays with its owner.
            _detailContainer.Children.Clear();

            foreach (RegionManagerControlBase regionManagerControl in _views)
            {
                regionManagerControl.LoadToRegion -= LoadControl;
                regionManagerControl.UnloadFromRegion -= UnloadControl;
            }
        }
    }
}
