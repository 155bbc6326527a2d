/*
 * Abstract base for watching the Excel selection: it holds a non-null Excel application and raises
 * SelectionChanged with a new cells-only selection snapshot each time a derived class calls
 * OnSelectionChanged. Derived monitors decide what triggers that call, wiring their triggers in
 * InitializeExcelEventListeners.
 */
using System;
using BelreVo.Utilities.Office.Excel;
namespace BelreVo.Utilities.Office.CellRefPicker
{
    public abstract class CellRefMonitor : IDisposable
    {
        public ExcelApplication ExcelApplication { get; private set; }

        protected abstract void InitializeExcelEventListeners();

        protected CellRefMonitor(ExcelApplication excelApplication)
        {
            // A null application fails here with ApplicationException, not ArgumentNullException.
            if (excelApplication == null)
                throw new ApplicationException("ExcelApplication cannot be null");
            ExcelApplication = excelApplication;
        }

        public virtual void Dispose()
        {
        }

        public event EventHandler<SelectionChangedEventArgs> SelectionChanged;

        private void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            // With no subscribers, raising the event does nothing.
            if (SelectionChanged != null)
                SelectionChanged(this, e);
        }

        protected void OnSelectionChanged()
        {
            OnSelectionChanged(new SelectionChangedEventArgs(ExcelSelectionInfoFactory.NewExcelSelectionInfoCellsOnly(ExcelApplication, false)));
        }
    }
}
