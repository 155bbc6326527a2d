using System;
using System.Collections.Generic;
using System.Windows;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Detail.Controls;

namespace BelreVo.TaskPane.Panes.Detail
{
    /// <summary>
    /// Interaction logic for _control.xaml.  Using Handlers for specific types of objects rather than
    /// a secondary lookup.  When possible, we will send in specific types to the IContextHandler.
    /// </summary>
    public class WordDetailControl : DetailControl
    {
        private WordDetailContextSelectorWrapper _contextSelector;

        /// <summary>
        /// Constructor for Word Control
        /// </summary>
        public WordDetailControl()
        {
            _contextManager = Globals.ContextManager;

            // Unlike PowerPoint, the selector is not a region here, so RegisterHandlers and
            // UnregisterHandlers reach it themselves.
            _contextSelector = new WordDetailContextSelectorWrapper();
            List<RegionManagerControlBase> regions = new List<RegionManagerControlBase>
                {
                    new StatusMessageBaseControl(),
                    new DelayedLoadRegionManagerControl(new AuditFormulaControlLoader()),
                    new DelayedLoadRegionManagerControl(new ActiveGraphControlLoader()),
                    new DelayedLoadRegionManagerControl(new LinkedItemControlLoader())
                };
            InitializeControls(regions);
        }

        protected override void RegisterHandlers()
        {
            _contextSelector.Register(Globals.ContextManager);
            base.RegisterHandlers();
        }

        /// <summary>
        /// Handles any Word specific unregistrations
        /// required for Word CO.
        /// </summary>
        protected override void UnregisterHandlers()
        {

            // The selector is unregistered before the regions.
            _contextSelector.Unregister(Globals.ContextManager);
            base.UnregisterHandlers();
        }
        /// <summary>
        /// Handles the Visibility of TextBlock based upon whether any content has been rendered.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected override void UpdateNoDetailTextBlock(object sender, EventArgs e)
        {
            try
            {
                // Visible detail takes precedence; the multiple-selection notice shows only when
                // nothing is displaying and several objects are selected.
                bool multipleObjectsAreSelected = _contextSelector.AreMultipleObjectsSelected;
                bool isDetailDisplaying = _detailRegionManager.HasDetailAvailable();
                // With no detail: multiple selection shows the multiple notice, otherwise the
                // plain notice; never both at once.
                NoDetailTextBlock.Visibility = isDetailDisplaying || multipleObjectsAreSelected ? Visibility.Collapsed : Visibility.Visible;
                NoDetailMultipleSelectedTextBlock.Visibility = (isDetailDisplaying || !multipleObjectsAreSelected) ? Visibility.Collapsed : Visibility.Visible;
            }
            catch (Exception stex)
            {
                TPLogger.Error(stex);
            }
        }
    }
}
