/*
 * Connects the PowerPoint monitor to the shared active-object monitoring in the base class.
 * PowerPoint selection events are passed on to the base handler, and new active objects are built
 * by the PowerPoint selection factory from the application and the previous selection. Graphs
 * whose content is not loaded are rejected during the selection check.
 */
using System.Collections.Generic;

using BelreVo.Interop.CoiDirector;

namespace BelreVo.Utilities.Office.PowerPoint
{
    public class PowerPointActiveObjectMonitor : ActiveObjectMonitorBase
    {
        private PowerPointMonitor _pptMonitor;

        public PowerPointActiveObjectMonitor(PowerPointMonitor officeMonitor, ICoiDirectorInternal coiDirector) :
            base(officeMonitor, coiDirector)
        {
            _pptMonitor = officeMonitor;
            if (_pptMonitor != null) _pptMonitor.SelectionChanged += OnSelectionChanged;
        }

        public override void Dispose()
        {
            // Unsubscribing before base disposal stops the monitor from calling into a disposed
            // instance.
            if (_pptMonitor != null) _pptMonitor.SelectionChanged -= OnSelectionChanged;
            base.Dispose();
        }

        protected override List<IActiveObjectSelection> GetNewActiveObjects()
        {
            PowerPointApplication pptApp = null;
            if (_pptMonitor != null) pptApp = _pptMonitor.PPTApp;

            // The previous selection is passed on only if it is PowerPoint selection info;
            // otherwise the as cast gives null.
            return PowerPointActiveObjectSelectionFactory.GetActiveObjectsFromSelection(
                _coiDirector, pptApp,
                _prevOriginalSelection as PowerPointSelectionInfoBase);
        }

        private void OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            OnSelectionChanged(e.SelectionInfo);
        }

        protected override bool ExtraSelectionChangedCheck(IActiveObjectSelection activeObjectSelection)
        {
            if (activeObjectSelection.Type != ActiveObjectSelectionType.PptActiveGraph) return true;
            var activeGraph = activeObjectSelection as ActiveGraphSelection;
            // IsActiveGraphLoaded also returns true when parsing throws or when the OLE object is
            // not an FDSChart. Only a parsed graph without template data fails this check, and
            // both stored previous selections are then cleared.
            if (_pptMonitor != null && activeGraph != null && !ActiveObjectUtilities.IsActiveGraphLoaded(activeGraph))
            {
                _pptMonitor.InvalidatePreviousSelection();
                _prevActiveObjectsSelections = null;
                return false;
            }

            return true;
        }
    }
}
