using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Detail.Controls;
using System;
using System.Collections.Generic;
using BelreVo.TaskPane.Lib.Controls;

namespace BelreVo.TaskPane.Panes.Detail
{
    /// <summary>
    /// Interaction logic for _control.xaml.  Using Handlers for specific types of objects rather than
    /// a secondary lookup.  When possible, we will send in specific types to the IContextHandler.
    /// </summary>
    public class ExcelDetailControl : DetailControl
    {
        #region constructors
        /// <summary>
        /// Constructor for Excel CO control
        /// </summary>
        public ExcelDetailControl()
        {
            // Must be set before InitializeControls, which hands it to the RegionManager.
            _contextManager = Globals.ContextManager;
            InitializeControls(GetRegionManagerControlList());
        }

        /// <summary>
        /// List order is the order in which sections appear in the panel.
        /// </summary>
        private List<RegionManagerControlBase> GetRegionManagerControlList()
        {
            List<RegionManagerControlBase> regionManagerControlList = new List<RegionManagerControlBase>();

            try
            {
                regionManagerControlList.Add(new StatusMessageBaseControl());
                regionManagerControlList.Add(new SDMLinksControl());
                regionManagerControlList.Add(new CompanyGuideControl());
                regionManagerControlList.Add(new DelayedLoadRegionManagerControl(new AuditFormulaControlLoader()));
                regionManagerControlList.Add(new DelayedLoadRegionManagerControl(new ActiveGraphControlLoader()));
                regionManagerControlList.Add(new DelayedLoadRegionManagerControl(new LinkedItemControlLoader()));
                regionManagerControlList.Add(new DelayedLoadRegionManagerControl(new LinkedSlideControlLoader()));
            }
            catch (Exception stex)
            {
                // If a constructor throws, the sections already added are still returned and the
                // rest are missing.
                TPLogger.Error(stex);
            }

            return regionManagerControlList;
        }

        #endregion constructors
    }
}
