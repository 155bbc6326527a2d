/*
 * Monitor that relays an ExcelRangeMonitor, built with the value 100, instead of subscribing to
 * Excel events. Each SelectionChanged from that inner monitor is raised again as the base event
 * with a new cells-only snapshot. Dispose unhooks and disposes the inner monitor once.
 */
using System;
using BelreVo.Utilities.Office.Excel;
namespace BelreVo.Utilities.Office.CellRefPicker
{
    public class PollingCellRefMonitor : CellRefMonitor
    {
        public PollingCellRefMonitor(ExcelApplication excelApplication)
            : base(excelApplication)
        {
            InitializeExcelEventListeners();
        }

        /// <summary>
        /// Sealed because the constructor calls this method, and a further override would run
        /// before its own class's constructor.
        /// </summary>
        protected sealed override void InitializeExcelEventListeners()
        {
            _rangeMonitor = new ExcelRangeMonitor(ExcelApplication, 100);
            _rangeMonitor.SelectionChanged += OnExcelSelectionChanged;
        }

        /// <summary>
        /// The incoming arguments are dropped and a new snapshot is built by the base class.
        /// </summary>
        private void OnExcelSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            OnSelectionChanged();
        }

        private bool _isDisposed;
        private ExcelMonitor _rangeMonitor;

        /// <summary>
        /// Repeat calls return at once. The flag is set even when teardown throws, so a failed
        /// dispose is not retried.
        /// </summary>
        public override void Dispose()
        {
            if (_isDisposed)
                return;

            try
            {
                if (_rangeMonitor != null)
                {
                    _rangeMonitor.SelectionChanged -= OnExcelSelectionChanged;
                    _rangeMonitor.Dispose();
                    _rangeMonitor = null;
                }
                base.Dispose();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
            _isDisposed = true;
        }
    }
}
