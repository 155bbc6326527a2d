/*
 * Provides a document view model for pages that are only displayed: its editing, selection, table,
 * clipboard, printing and navigation overrides either have empty bodies or return false or null.
 * The working parts are binding and teardown. BindToDocumentViewer subscribes to the viewer's
 * loading-finished event so that the base workload-finished handling runs when a page loads.
 * Dispose disposes the viewer at once and defers the base dispose to the main dispatcher at
 * background priority. Viewer exposes the bound viewer as a HomePageViewer, which is null when a
 * different viewer type was bound.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Input;
using System.Windows.Threading;
using EvtaTra.Utilities;
using BelreVo.SDM.BeldeRix;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.WPF.Controls;
using BelreVo.SDM.WPF.Controls.Document;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.ViewModels.Document
{
    // DocumentViewModel to be used when the document is view-only: WebFetch, Favorites, Tools pages, etc.
    public class ViewOnlyDocumentViewModel : DocumentViewModel
    {
        /// <summary>
        /// Cast with as, so the value is null unless a HomePageViewer was bound. Dispose relies on
        /// it holding one.
        /// </summary>
        protected HomePageViewer Viewer
        {
            get { return DocumentViewer as HomePageViewer; }
        }

        public ViewOnlyDocumentViewModel(SdmWindowViewModel sdmWindowViewModel, IDocumentDefinition docDefinition) : base(sdmWindowViewModel, docDefinition)
        {
        }

        private void DocumentViewerOnDocumentLoadingFinished(object sender, EventArgs eventArgs)
        {
            try
            {
                // Exceptions from the base completion logic are logged here, so they don't
                // propagate back into the viewer raising the event.
                OnWorkloadFinished();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        public override void Dispose()
        {
            // A second call returns at once.
            if (IsDisposed) // avoid redundancy
            {
                return;
            }

            // The viewer is disposed synchronously on the calling thread, before the base dispose
            // is queued.
            Viewer.Dispose();

            // The base dispose is queued on the main dispatcher at Background priority and runs
            // later. A failure there is logged and does not reach the caller.
            AppEnvironment.BeginInvokeOnMainDispatcher(() =>
                                                       {
                                                           try
                                                           {
                                                               base.Dispose();
                                                           }
                                                           catch (Exception e)
                                                           {
                                                               Logger.LogError("Failed to dispose view only document VM", e);
                                                           }
                                                       }, DispatcherPriority.Background);
            // The flag is set right after queuing, so a repeated Dispose returns early even if the
            // queued base dispose has not run yet.
            IsDisposed = true;
        }

        public override void BindToDocumentViewer(DocumentViewer viewer)
        {
            base.BindToDocumentViewer(viewer);
            // Subscribed after the base binding, so DocumentViewer is already assigned.
            // UnhookEvents below is empty, so this subscription is not removed there.
            DocumentViewer.DocumentLoadingFinished += DocumentViewerOnDocumentLoadingFinished;
        }

        protected override void UnhookEvents()
        {
        }

        /// <summary>
        /// Always false. Together with SupportsLinking and the empty NavigateLinkImpl, this means
        /// linking does nothing on these pages.
        /// </summary>
        protected override bool IsReadyForNavigatingLinks
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Null means these pages offer no context menu view model.
        /// </summary>
        public override ContextMenuViewModel ContextMenuViewModel
        {
            get
            {
                return null;
            }
        }

        public override bool IsInInputMode
        {
            get
            {
                return false;
            }
        }

        public override bool SupportsLinking
        {
            get
            {
                return false;
            }
        }

        public override bool IsAnyTextRangeSelected
        {
            get
            {
                return false;
            }
        }

        public override void NextTableImpl()
        {
        }

        public override void PreviousTableImpl()
        {
        }

        protected override void NavigateLinkImpl(LinkNavigateEventArgs args)
        {
        }

        protected override void HandleArrowKeyNavigate(System.Windows.Forms.KeyEventArgs e, bool isCtrlDown)
        {
        }

        protected override bool EnterColumnModeImpl()
        {
            return false;
        }

        protected override bool EnterRowModeImpl()
        {
            return false;
        }

        /// <summary>
        /// The out parameter must be assigned, and reporting no tables leaves table mode with
        /// nothing to enter.
        /// </summary>
        protected override void EnterTableModeImpl(bool shouldTryWithFirstTable, out bool anyTablesFound)
        {
            anyTablesFound = false;
        }

        protected override void EnterFreeSelectModeImpl()
        {
        }

        protected override void EnterViewOnlyModeImpl()
        {
        }

        /// <summary>
        /// Returns null for any text block.
        /// </summary>
        public override SourceWrapper GetSource(TextExtent block)
        {
            return null;
        }

        public override void Paste()
        {
        }

        public override void Cut()
        {
        }

        public override void Copy()
        {
        }

        public override void CopyLink()
        {
        }

        public override bool HandleEnterKeyEvent()
        {
            return false;
        }

        public override bool HandleCtrlEnterKeyEvent()
        {
            return false;
        }
        
        public override bool HandleEscKeyEvent()
        {
            return false;
        }

        public override void SaveAs()
        {
        }

        public override void Print()
        {
        }

        public override void ShowFindDialog()
        {
        }
        
        public override void RefreshDocument()
        {
        }

        /// <summary>
        /// Both culture guesses return null rather than an empty list.
        /// </summary>
        protected override List<CultureInfo> GuessCultureUnderTableMode()
        {
            return null;
        }

        protected override List<CultureInfo> GuessCultureUnderCellMode()
        {
            return null;
        }

        /// <summary>
        /// The allTheWay flag is ignored, and nothing is sent.
        /// </summary>
        protected override void SendSourceImpl(bool allTheWay)
        {
        }
    }
}
