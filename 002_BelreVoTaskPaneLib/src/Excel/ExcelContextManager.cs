/*
 * Tracks what the user has selected in Excel and turns it into a context type and a formula parser
 * for the task pane. ConnectToApplication creates a selection monitor and subscribes to its four
 * events. DisconnectFromApplication unsubscribes, disposes the monitor and drops the retry timer.
 * The immediate events only cancel a pending retry. The buffered events do the real work in
 * OnBufferSelectionChanged, which defers while Excel is busy, resets CurrentQuery, classifies the
 * selection and raises both context-changed alerts. Events about changed cell contents are ignored
 * while the current query reports IsFdsLive.
 */
namespace BelreVo.TaskPane.Lib.Excel
{
    using System;

    using BelreVo.Utilities.Atlas;
    using BelreVo.Utilities.Office;
    using BelreVo.Utilities.Office.Excel;

    public sealed class ExcelContextManager : ContextManagerBase
    {
        /// <summary>
        /// Backing field for CurrentQuery; null means the getter builds a fresh
        /// ActiveCellFormulaParser the next time it is read.
        /// </summary>
        private BaseFormulaParser _currentQuery;
        /// <summary>
        /// The incoming active cell is compared with this by address and by formula; it is reset to
        /// null on disconnect.
        /// </summary>
        private IActiveCellInfo _previousCellInfo;

        /// <summary>
        /// Null until ConnectToApplication succeeds and again after DisconnectFromApplication;
        /// IsSuspended and CurrentSelectionInfo read it without a check, so they need a connected
        /// monitor.
        /// </summary>
        private ExcelMonitor SelectionMonitor { get; set; }

        public ExcelContextManager()
        {
            // Starting value that holds until the first buffered selection event is classified.
            CurrentSelectionContext = ContextSelectionType.Uninitialized;

            _externEventSubscriberCount = 0;
        }

        /// <summary>
        /// Suspension lives entirely in the monitor; this manager keeps no flag of its own.
        /// </summary>
        public override bool IsSuspended
        {
            get => SelectionMonitor.IsSuspended;
            set => SelectionMonitor.IsSuspended = value;
        }

        /// <summary>
        /// Does nothing while no monitor is connected.
        /// </summary>
        public override void ForceContextRefresh()
        {
            if (this.SelectionMonitor != null)
            {
                this.SelectionMonitor.ForceRefresh();
            }
        }

        /// <summary>
        /// Two nulls count as the same cell, a null against a non-null counts as different, and
        /// otherwise only the addresses are compared.
        /// </summary>
        private bool ActiveCellIsSameAsPrevious(IActiveCellInfo cellInfo)
        {
            if (cellInfo == null || _previousCellInfo == null)
            {
                return cellInfo == null && _previousCellInfo == null;
            }

            return cellInfo.Address == _previousCellInfo.Address;
        }

        /// <summary>
        /// Same null rules as the address check, but only the formula text is compared.
        /// </summary>
        private bool SelectedFormulaIsSameAsPrevious(IActiveCellInfo cellInfo)
        {
            if (cellInfo == null || _previousCellInfo == null)
            {
                return cellInfo == null && _previousCellInfo == null;
            }

            return cellInfo.Formula == _previousCellInfo.Formula;
        }

        /// <summary>
        /// Without an available application no monitor is created; any failure while creating or
        /// subscribing is logged and not rethrown.
        /// </summary>
        protected override void ConnectToApplication()
        {
            if (!AppDependentObjectFactory.IsAppAvailable)
            {
                return;
            }

            try
            {
                this.SelectionMonitor = AppDependentObjectFactory.NewExcelRangeAndActiveCellMonitor();
                this.SelectionMonitor.SelectionChanged += OnSelectionChanged;
                this.SelectionMonitor.SelectionContentsChanged += OnSelectionContentsChanged;
                this.SelectionMonitor.BufferedSelectionChanged += OnBufferSelectionChanged;
                this.SelectionMonitor.BufferedSelectionContentsChanged += OnBufferedSelectionContentsChanged;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected override void DisconnectFromApplication()
        {
            try
            {
                // With no previous cell, the next comparison after reconnecting treats any
                // non-null cell as new.
                _previousCellInfo = null;

                if (this.SelectionMonitor != null)
                {
                    // Handlers are removed before Dispose so the monitor keeps no references back
                    // to this manager.
                    SelectionMonitor.SelectionChanged -= OnSelectionChanged;
                    SelectionMonitor.SelectionContentsChanged -= OnSelectionContentsChanged;
                    SelectionMonitor.BufferedSelectionChanged -= OnBufferSelectionChanged;
                    SelectionMonitor.BufferedSelectionContentsChanged -= OnBufferedSelectionContentsChanged;
                    this.SelectionMonitor.Dispose();
                    this.SelectionMonitor = null;
                }

                // Drops any pending busy-retry so it cannot trigger a refresh after disconnect.
                DisposeRefreshRetryTimer(ref _selectionChangedRetryTimer);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// While the current query is FDS-live, content changes are ignored; otherwise they are
        /// handled exactly like a buffered selection change.
        /// </summary>
        void OnBufferedSelectionContentsChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                if (CurrentQuery != null && CurrentQuery.IsFdsLive)
                {
                    return;
                }

                OnBufferSelectionChanged(sender, e);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Immediate counterpart of the buffered contents handler, with the same FDS-live skip.
        /// </summary>
        void OnSelectionContentsChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                if (CurrentQuery != null && CurrentQuery.IsFdsLive)
                {
                    return;
                }

                OnSelectionChanged(sender, e);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Performs no classification; it only cancels a pending retry, and the refresh is left to
        /// the buffered event.
        /// </summary>
        void OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                DisposeRefreshRetryTimer(ref _selectionChangedRetryTimer);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public override void OnBufferSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // If Excel is busy, the timer will retry.  Otherwise, we won't enter this block.

                if (Globals.OfficeAppInfo.Name == "Microsoft Excel" && Globals.ExcelApplication.AppIsBusy)
                {
                    DoSelectionChangedRefreshRetry(sender, e);
                    return;
                }

                // Clearing first means that when neither branch below assigns a parser, for
                // example when the address and formula both match the previous cell, the getter
                // builds a fresh one on the next read.
                CurrentQuery = null;

                // Cell and range selections take identical paths: a new parser is made when the
                // active cell's address or formula differs from the previous one.
                if (e.SelectionInfo is ExcelSelectionInfoCell)
                {
                    var activeCellInfo = e.SelectionInfo as IActiveCellInfo;
                    if (!ActiveCellIsSameAsPrevious(activeCellInfo) ||
                        !SelectedFormulaIsSameAsPrevious(activeCellInfo))
                    {
                        CurrentQuery = new ActiveCellFormulaParser();
                    }
                }
                else if (e.SelectionInfo is ExcelSelectionInfoRange)
                {
                    var activeCellInfo = e.SelectionInfo as IActiveCellInfo;
                    if (!ActiveCellIsSameAsPrevious(activeCellInfo) ||
                        !SelectedFormulaIsSameAsPrevious(activeCellInfo))
                    {
                        CurrentQuery = new ActiveCellFormulaParser();
                    }
                }

                // Must follow the parser reset above, because the classification reads
                // CurrentQuery.IsValid.
                CurrentSelectionContext = GetCurrentExcelSelectionType(e.SelectionInfo);
                AlertContextChanged(e);
                AlertUnfilteredContextChanged(e);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Checks run in order: status bar, ribbon or context menu gives Other, then an FDSChart
        /// OLE selection gives ActiveGraph, then a valid query gives AuditFormula, else Unknown.
        /// </summary>
        private ContextSelectionType GetCurrentExcelSelectionType(OfficeSelectionInfoBase selectionInfo)
        {
            if (selectionInfo.Type == OfficeSelectionType.StatusBar
                || selectionInfo.Type == OfficeSelectionType.Ribbon
                || selectionInfo.Type == OfficeSelectionType.ContextMenu)
            {
                return ContextSelectionType.Other;
            }

            if (IsActiveGraphSelected(selectionInfo))
            {
                return ContextSelectionType.ActiveGraph;
            }

            if (CurrentQuery.IsValid)
            {
                return ContextSelectionType.AuditFormula;
            }

            return ContextSelectionType.Unknown;
        }

        /// <summary>
        /// True only when the selection is an OLE object that reports an active graph and that
        /// graph is an FDSChart interop object.
        /// </summary>
        private static bool IsActiveGraphSelected(OfficeSelectionInfoBase selectionInfo)
        {
            var optInfo = selectionInfo as ExcelSelectionInfoOleObject;
            if (optInfo == null || !optInfo.IsActiveGraph())
            {
                return false;
            }

            if (!(optInfo.GetActiveGraph() is Interop.FDSChart.FDSChart))
            {
                return false;
            }

            return true;
        }

        #region OfficeContextManagerBase overrides

        /// <summary>
        /// Never returns null; a cleared field is replaced by a new ActiveCellFormulaParser on
        /// read.
        /// </summary>
        public override BaseFormulaParser CurrentQuery
        {
            get => _currentQuery ?? (_currentQuery = new ActiveCellFormulaParser());
            protected set => _currentQuery = value;
        }

        /// <summary>
        /// Reads the monitor directly, so it needs a connected monitor.
        /// </summary>
        public override OfficeSelectionInfoBase CurrentSelectionInfo => this.SelectionMonitor.CurrentSelection;
        #endregion
    }
}
