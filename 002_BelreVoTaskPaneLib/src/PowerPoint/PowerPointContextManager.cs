/*
 * Turns PowerPoint selection-change notifications into a context type and, for active fields, a
 * formula query that the rest of the task pane reads. ConnectToApplication creates a selection
 * monitor and subscribes to its two events; DisconnectFromApplication undoes that and disposes the
 * retry timer. OnBufferSelectionChanged defers work while PowerPoint is busy and ignores repeats
 * of the stored selection. Otherwise it calls SetCurrentQueryAndCurrentSelectionContext, which
 * classifies the selection, alerts listeners and records the arguments.
 */
using System;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.PowerPoint;

namespace BelreVo.TaskPane.Lib.PowerPoint
{
    public class PowerPointContextManager : ContextCollectionManagerBase
    {
        private BaseFormulaParser _currentQuery;

        protected override void SetCurrentQueryAndCurrentSelectionContext(SelectionChangedEventArgs e)
        {
            try
            {
                // default values set; to be overwritten in conditional logic
                CurrentQuery = null;
                // Resetting first means a selection that matches no branch ends as Unknown with no
                // query, instead of keeping the previous selection's values.
                CurrentSelectionContext = ContextSelectionType.Unknown;

                // capture selection info for external access (comments, context managements, etc.)
                CurrentSelectionInfo = e.SelectionInfo;

                if (e.SelectionInfo.Type == OfficeSelectionType.Other)
                {
                    CurrentSelectionContext = ContextSelectionType.None;
                }
                else if (e.SelectionInfo.Type == OfficeSelectionType.OtherView)
                {
                    CurrentSelectionContext = ContextSelectionType.PptOtherView;
                }
                else if (e.SelectionInfo.Type == OfficeSelectionType.ActiveObjectSelection)
                {
                    var pptActiveObject = e.SelectionInfo as PowerPointActiveObjectSelectionInfo;
                    if (pptActiveObject != null)
                    {
                        // An active-object selection becomes AuditFormula only when the selected
                        // object is an active field; any other object leaves the context at
                        // Unknown.
                        var afObject = pptActiveObject.SelectedObject as ActiveFieldSelection;
                        if (afObject != null)
                        {
                            CurrentQuery = new ActiveFieldFormulaParser(afObject);
                            CurrentSelectionContext = ContextSelectionType.AuditFormula;
                        }
                    }
                }
                else if (e.SelectionInfo.Type == OfficeSelectionType.PowerPointActiveGraph)
                {
                    CurrentSelectionContext = ContextSelectionType.ActiveGraph;
                }
                else if (e.SelectionInfo.Type == OfficeSelectionType.PowerPointLinkedItem)
                {
                    CurrentSelectionContext = ContextSelectionType.LinkedItem;
                }
                else if (e.SelectionInfo.Type == OfficeSelectionType.PowerPointLinkedSlide)
                {
                    CurrentSelectionContext = ContextSelectionType.LinkedSlide;
                }

                // Listeners are alerted before PrevSelectionArgs is updated to these arguments.
                AlertContextChanged(e);
                PrevSelectionArgs = e;
            }
            catch (Exception ex)
            {
                // An exception part way through leaves the assignments already made in place and
                // skips the alert.
                TPLogger.Error(ex);
            }
        }

        protected override void ConnectToApplication()
        {
            // Without an available application, no monitor is attached and the manager receives no
            // selection events.
            if (!AppDependentObjectFactory.IsAppAvailable)
                return;

            try
            {
                AttachSelectionMonitor(AppDependentObjectFactory.NewPowerPointActiveObjectMonitor());
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Internal, so code in the same assembly can attach a monitor it built itself; both the
        /// filtered and the unfiltered handlers are subscribed.
        /// </summary>
        internal void AttachSelectionMonitor(PowerPointActiveObjectMonitor monitor)
        {
            SelectionMonitor = monitor;
            SelectionMonitor.SelectionChanged += OnContextCollectionChanged;
            SelectionMonitor.UnfilteredSelectionChanged += OnUnfilteredSelectionChanged;
        }

        protected override void DisconnectFromApplication()
        {
            try
            {
                if (SelectionMonitor != null)
                {
                    // Handlers are removed before Dispose and the field is cleared, so a later
                    // disconnect skips this block.
                    SelectionMonitor.SelectionChanged -= OnContextCollectionChanged;
                    SelectionMonitor.UnfilteredSelectionChanged -= OnUnfilteredSelectionChanged;
                    SelectionMonitor.Dispose();
                    SelectionMonitor = null;
                }
                // The timer field is passed by ref so the helper can act on the field itself.
                ContextManagerBase.DisposeRefreshRetryTimer(ref this._selectionChangedRetryTimer);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Handler called when the BelreVoOfficeBufferSelectionChanged event fires
        /// </summary>
        /// <remarks>
        /// Determines the CurrentSelectionContext based on the BelreVoOfficeSelectionType contained within the SelectionChangedEventArgs 
        /// </remarks>
        /// <param name="sender">BelreVoOfficeBuffer that fired the event</param>
        /// <param name="e">SelectionChangedEventArgs that contains the BelreVoOfficeSelectionType</param>
        public override void OnBufferSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // While PowerPoint reports itself busy, the event goes to the retry path and
                // nothing is classified now.
                if (Globals.PowerPointApplication != null && Globals.PowerPointApplication.AppIsBusy)
                {
                    DoSelectionChangedRefreshRetry(sender, e);
                    return;
                }

                // only set the current query and context type if the selection has actually changed
                if (e.SelectionInfo != null && e.SelectionInfo.IsSameAs(CurrentSelectionInfo))
                {
                    // A repeat of the stored selection returns without reclassifying or alerting
                    // listeners.
                    return;
                }

                SetCurrentQueryAndCurrentSelectionContext(e);

            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public override BaseFormulaParser CurrentQuery
        {
            // The default parser is cached, so after a reset to null the following reads share one
            // new empty parser until the setter replaces it.
            get { return _currentQuery ?? (_currentQuery = new ActiveFieldFormulaParser()); } // must return non-null to not break host applications
            protected set { _currentQuery = value; }
        }
    }
}
