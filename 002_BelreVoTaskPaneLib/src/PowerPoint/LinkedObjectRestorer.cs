/*
 * Base restorer that remembers the pane active at creation and reactivates it on Restore; derived
 * restorers get the selection type and original selection range through the protected fields.
 */
using BelreVo.Utilities.Office;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.TaskPane.Lib.PowerPoint
{
    public class LinkedObjectRestorer
    {

        private readonly Pane _originalActivePane;
        protected PpSelectionType LinkedObjectType;
        protected object OriginalSelectionRange;

        public LinkedObjectRestorer(Pane pane, PpSelectionType linkedType)
        {
            _originalActivePane = pane;
            LinkedObjectType = linkedType;
        }
        public virtual void Restore()
        {
            if (_originalActivePane != null)
                _originalActivePane.Activate();
        }
    }
}
