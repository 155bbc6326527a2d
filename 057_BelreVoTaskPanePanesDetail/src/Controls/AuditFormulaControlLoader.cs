/*
 * Decides whether the formula audit control applies and creates it. ShouldLoad uses the same
 * online and formula-selection test that AuditFormulaControl checks before refreshing its view
 * model.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    public class AuditFormulaControlLoader : IDetailControlLoader
    {
        public bool ShouldLoad(ContextManagerBase contextManager)
        {
            return contextManager.HasOnlineConnection && contextManager.CurrentSelectionContext == ContextSelectionType.Formula;
        }

        public RegionManagerControlBase CreateDetailControl()
        {
            return new AuditFormulaControl();
        }
    }
}
