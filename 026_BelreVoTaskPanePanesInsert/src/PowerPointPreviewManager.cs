/*
 * Drives the PowerPoint data preview for the insert and edit panes. UpdatePreview runs a chain of
 * checks (standard view, skip flag, subclass readiness, options, output generator, CanOutput),
 * generates the output and passes it to DoPreview together with a previewer chosen from the
 * data-preview setting. The insert manager needs a text selection inside a shape. The edit manager
 * needs the Guid of the output being edited and supplies its previous ticker, formula, format and
 * layout.
 */
using System;

using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.PowerPoint;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
    public abstract class PowerPointPreviewManagerBase : PreviewManagerBase
    {
        /// <summary>
        /// Cached previewer, which the PowerPointPreviewer getter replaces whenever it no longer
        /// matches the setting.
        /// </summary>
        private IPowerPointPreviewer _powerPointPreviewer;

        protected abstract bool ReadyToPreview();
        protected abstract void DoPreview(IPowerPointPreviewer previewer, PowerPointOutputText output);

        protected IPowerPointPreviewer PowerPointPreviewer
        {
            get
            {
                // The previewer is rebuilt when nothing is cached, when the setting is True but
                // the cache is not a text previewer, or when it is NoPreview but the cache is not
                // a no-op previewer. Any other setting keeps the cached previewer, and a rebuild
                // for such a setting creates a PowerPointNoPreviewer. The old previewer is
                // disposed before it is replaced.
                if (null == _powerPointPreviewer
                  || (SidebarSettings.PowerPointDataPreview.Value == PowerPointDataPreviewType.True && !(_powerPointPreviewer is PowerPointTextPreviewer))
                  || (SidebarSettings.PowerPointDataPreview.Value == PowerPointDataPreviewType.NoPreview && !(_powerPointPreviewer is PowerPointNoPreviewer)))
                {
                    if (null != _powerPointPreviewer)
                    {
                        _powerPointPreviewer.Dispose();
                    }

                    if (SidebarSettings.PowerPointDataPreview.Value == PowerPointDataPreviewType.True)
                    {
                        _powerPointPreviewer = new PowerPointTextPreviewer();
                    }
                    else
                    {
                        _powerPointPreviewer = new PowerPointNoPreviewer();
                    }
                }

                return _powerPointPreviewer;
            }
        }

        public override void UpdatePreview(InsertControlViewModelBase vm)
        {
            try
            {
                // This is a direct cast, so Globals.PowerPointApplication must be a
                // PowerPointApplication. Outside standard view, no preview is shown.
                if (!((BelreVo.Utilities.Office.PowerPoint.PowerPointApplication)Globals.PowerPointApplication).IsInStandardView)
                {
                    return;
                }
                if (vm.ShouldSkipPreview)
                {
                    return;
                }
                if (!this.ReadyToPreview())
                {
                    return;
                }
                if (null == vm.Options)
                {
                    return;
                }
                var Generator = vm.Options.Mode as IPowerPointOutputGenerator;
                if (null == Generator)
                {
                    return;
                }
                string error;
                if (!Generator.CanOutput(vm.IdentifierListViewModel, vm.FormulaWorkspaceViewModel, out error))
                {
                    // Only a CanOutput failure clears an existing preview; the other early returns
                    // leave whatever is shown in place.
                    ClearPreview();
                    return;
                }
                var output = Generator.GeneratePowerPointOutput(vm.IdentifierListViewModel, vm.FormulaWorkspaceViewModel, vm.Options);
                if (null == output)
                {
                    return;
                }
                // Checked again after generation so that a skip set while the output was being
                // built still suppresses the preview.
                if (vm.ShouldSkipPreview)
                {
                    return;
                }
                this.DoPreview(this.PowerPointPreviewer, output);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public override bool IsVisiblePreviewType
        {
            get { return SidebarSettings.PowerPointDataPreview.Value != PowerPointDataPreviewType.NoPreview; }
        }

        public override void ClearPreview()
        {
            this.PowerPointPreviewer.ClearPreview();
        }
    }

    public class PowerPointInsertPreviewManager : PowerPointPreviewManagerBase
    {
        protected override bool ReadyToPreview()
        {
            try
            {
                // Ready when the selection is text inside a shape range and either a preview is
                // already showing or the selection is not in a non-empty table cell. An exception
                // counts as not ready.
                return Globals.PowerPointApplication.HasTextSelection
                  && Globals.PowerPointApplication.IsSelectionInShapeRange
                  && (this.PowerPointPreviewer.HasPreview || !Globals.PowerPointApplication.IsSelectionInNonEmptyTableCell);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                return false;
            }
        }

        protected override void DoPreview(IPowerPointPreviewer previewer, PowerPointOutputText output)
        {
            output.AdvanceCursorPastSelection();
            previewer.ShowInsertPreview(output);
        }
    }

    public class PowerPointEditPreviewManager : PowerPointPreviewManagerBase
    {
        /// <summary>
        /// Identifies the output being edited. While it is null or empty, ReadyToPreview is false
        /// and no edit preview is shown.
        /// </summary>
        public string Guid { get; set; }

        public string PreviousTicker { get; set; }

        public string PreviousFormula { get; set; }

        public string PreviousFormat { get; set; }

        public string PreviousLayout { get; set; }

        protected override bool ReadyToPreview()
        {
            return !String.IsNullOrEmpty(this.Guid);
        }

        protected override void DoPreview(IPowerPointPreviewer previewer, PowerPointOutputText output)
        {
            previewer.ShowEditPreview(output, this.Guid, this.PreviousTicker, this.PreviousFormula, this.PreviousFormat, this.PreviousLayout);
        }


        public override bool hasDisplayIssue(InsertControlViewModelBase vm)
        {
            // Generates the output without UpdatePreview's view, readiness or CanOutput checks,
            // and reports whether that output has a display error for Guid. vm.Options must be
            // non-null here.
            var Generator = vm.Options.Mode as IPowerPointOutputGenerator;
            if (null == Generator)
            {
                return false;
            }
            var output = Generator.GeneratePowerPointOutput(vm.IdentifierListViewModel, vm.FormulaWorkspaceViewModel, vm.Options);
            if (null == output)
            {
                return false;
            }

            if (output.GetDisplayError(this.Guid) != null)
            {
                return true;
            }
            return false;
        }
    }
}
