using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Detail.Controls;
using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.Detail
{
    /// <summary>
    /// Interaction logic for _control.xaml.  Using Handlers for specific types of objects rather than
    /// a secondary lookup.  When possible, we will send in specific types to the IContextHandler.
    /// </summary>
    public class PowerPointDetailControl : DetailControl
    {
        private PowerPointDetailContextSelectorWrapper _contextSelector;

        /// <summary>
        /// Constructor for PowerPoint control
        /// </summary>
        public PowerPointDetailControl()
        {
            // Must be set before InitializeControls, which hands it to the RegionManager.
            _contextManager = Globals.ContextManager;

            _contextSelector = new PowerPointDetailContextSelectorWrapper();

            // The context selector is included as a region, so it takes part in registration and
            // counts toward HasDetailAvailable.
            List<RegionManagerControlBase> regions = new List<RegionManagerControlBase>
                {
                    _contextSelector,
                    new StatusMessageBaseControl(),
                    new DelayedLoadRegionManagerControl(new AuditFormulaControlLoader()),
                    new DelayedLoadRegionManagerControl(new ActiveGraphControlLoader()),
                    new DelayedLoadRegionManagerControl(new LinkedItemControlLoader()),
                    new DelayedLoadRegionManagerControl(new LinkedSlideControlLoader())
                };
            InitializeControls(regions);
        }

        public override void OnPaneActiveChanged()
        {
            base.OnPaneActiveChanged();

            // Ties the selector to the pane being active, in addition to the registration done on
            // selection.
            if (!PaneActive)
            {
                _contextSelector.Deactivate();
            }
            else
            {
                _contextSelector.Activate();
            }
        }
    }
}
