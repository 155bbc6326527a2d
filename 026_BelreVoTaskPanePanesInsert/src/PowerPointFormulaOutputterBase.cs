/*
 * Runs one PowerPoint formula output. It checks readiness, flushes events, calls CanOutput,
 * generates text, clears the preview, checks readiness again, then calls the subclass's DoOutput
 * under a focus suspender. Usage is logged and the selection and workspace are reset only if
 * DoOutput succeeds. Focus then returns to the sidebar.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.PowerPoint;
using BelreVo.TaskPane.Panes.Insert.Properties;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.Utilities.Office.PowerPoint;

namespace BelreVo.TaskPane.Panes.Insert
{
    public abstract class PowerPointFormulaOutputterBase : OutputterBase
    {
        protected IPowerPointOutputGenerator PowerPointOutputGenerator => _outputGenerator as IPowerPointOutputGenerator;

        /// <summary>
        /// Every subclass logs under "FormulaInserted", the replacer included.
        /// </summary>
        public PowerPointFormulaOutputterBase(InsertControlViewModelBase vm)
            : base(vm, (IOutputGenerator)vm.Options.Mode, new FormulaOutputUsageLogger("FormulaInserted", vm))
        {
        }
        protected virtual bool IsPowerPointReadyForInsert(bool isPreviewCleared)
        {
            if (!Globals.OfficeApplication.AppIsValid())
                return false;

            return true;
        }

        public override bool Execute()
        {
            try
            {
                if (!IsPowerPointReadyForInsert(isPreviewCleared: false))
                    return false;

                _vm.FlushPendingEvents();
                string reason;
                if (!PowerPointOutputGenerator.CanOutput(_vm.IdentifierListViewModel, _vm.FormulaWorkspaceViewModel, out reason))
                {
                    DisplayFailureMessage(reason);
                    return false;
                }

                var pptOutput = PowerPointOutputGenerator.GeneratePowerPointOutput(_vm.IdentifierListViewModel, _vm.FormulaWorkspaceViewModel, _vm.Options);

                if (pptOutput == null)
                    return false;

                _vm.ClearPreview();

                // The second check sees the state with the preview removed, which
                // PowerPointFormulaOutputter uses for its table prompt.
                if (!IsPowerPointReadyForInsert(isPreviewCleared: true))
                    return false;

                using (new SidebarFocusSuspender())
                {
                    if (DoOutput(pptOutput))
                    {
                        _outputUsageLogger.LogUsage();
                        _vm.FormulaListViewModel.DeselectAllFormulas();
                        _vm.FormulaWorkspaceViewModel.ResetToPlaceholder();
                    }
                }

                Globals.PaneManager.GiveFocus();  // Give focus back to Sidebar after WPP was focused

                // Returns true even when DoOutput returned false. Only failed checks, a null
                // output and exceptions return false.
                return true;
            }
            catch (OutputException e)
            {
                DisplayFailureMessage(e.Message);
                return false;
            }
            catch (System.Exception e)
            {
                DisplayFailureMessage();
                TPLogger.Error(e);
                return false;
            }
        }

        /// <summary>
        /// The result reports whether output succeeded, and it alone decides whether Execute logs
        /// and resets.
        /// </summary>
        protected abstract bool DoOutput(PowerPointOutputText powerPointOutputText);
    }
}
