/*
 * Tells the detail pane when to show linked-item details and how to build that view: it applies
 * only while the current selection context is a linked item.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    public class LinkedItemControlLoader : IDetailControlLoader
    {
        /// <see cref="IDetailControlLoader.ShouldLoad"/>
        public bool ShouldLoad(ContextManagerBase contextManager)
        {
            return contextManager.CurrentSelectionContext == ContextSelectionType.LinkedItem;
        }

        /// <see cref="IDetailControlLoader.CreateDetailControl"/>
        public RegionManagerControlBase CreateDetailControl()
        {
            // Each call builds a new control rather than reusing an earlier one.
            return new LinkedItemControl();
        }
    }
}
