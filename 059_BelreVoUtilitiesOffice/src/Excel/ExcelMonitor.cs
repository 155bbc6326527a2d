using System;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// Polls Excel's selection and raises SelectionChanged when it changes, as PowerPointMonitor
    /// does for PowerPoint.
    /// </summary>
    public class ExcelMonitor : OfficeContextMonitor
    {
        #region "Constructors"

        public ExcelMonitor(ExcelApplication excelApplication)
        {
            _selChangeDelay = SelectionChangeDelayInMilliseconds;
            Init(excelApplication);
        }

        public ExcelMonitor(ExcelApplication excelApplication, int selChangeDelay)
        {
            _selChangeDelay = selChangeDelay;
            Init(excelApplication);
        }

        private void Init(ExcelApplication excelApplication)
        {
            if (excelApplication == null)
            {
                throw new ArgumentNullException("appRef", "Excel monitor must be initialized with a valid application reference.");
            }
            _excelApplication = excelApplication;
            StartPolling();
        }

        #endregion "Constructors"

        #region "Members"

        protected ExcelApplication _excelApplication;

        private OfficeSelectionInfoBase _prevSelection;

        private string _prevContents;

        #endregion "Members"

        public event EventHandler<SelectionChangedEventArgs> SelectionChanged;

        /// <summary>The selection stayed, but what its active cell holds changed.</summary>
        public event EventHandler<SelectionChangedEventArgs> SelectionContentsChanged;

        /// <summary>As SelectionChanged, once the selection stayed for SelectionChangedBuffer polls.</summary>
        public event EventHandler<SelectionChangedEventArgs> BufferedSelectionChanged;

        /// <summary>As SelectionContentsChanged, once the contents stayed for SelectionContentsChangedBuffer polls.</summary>
        public event EventHandler<SelectionChangedEventArgs> BufferedSelectionContentsChanged;

        protected override void OnDispose()
        {
            _excelApplication = null;
            SelectionChanged = null;
            SelectionContentsChanged = null;
            BufferedSelectionChanged = null;
            BufferedSelectionContentsChanged = null;
        }

        public OfficeSelectionInfoBase CurrentSelection
        {
            get { return _prevSelection; }
        }

        public ExcelApplication ExcelApp
        {
            get { return _excelApplication; }
        }

        protected override OfficeApplication OfficeApp => _excelApplication;

        protected override bool HaveEventListeners => SelectionChanged != null || SelectionContentsChanged != null
            || BufferedSelectionChanged != null || BufferedSelectionContentsChanged != null;

        protected override void CheckForChangeInSelection()
        {
            // Excel refuses its object model while a cell is being edited or it is busy.
            if (_excelApplication.IsInEditMode || _excelApplication.AppIsBusy)
            {
                return;
            }

            var latestSel = GetSelection();

            var latestContents = Contents(latestSel);

            if (_prevSelection == null || !IsSameSelection(_prevSelection, latestSel))
            {
                _selectionChangedDelay = 0;
                _selectionContentsChangedDelay = _selectionContentsChangedBuffer;
                _prevSelection = latestSel;
                _prevContents = latestContents;
                FireEvent(SelectionChanged, latestSel);
            }
            else if (latestContents != _prevContents)
            {
                _selectionContentsChangedDelay = 0;
                _prevSelection = latestSel;
                _prevContents = latestContents;
                FireEvent(SelectionContentsChanged, latestSel);
            }
            // A change fires its buffered event only after staying unchanged for the buffer's polls.
            else if (_selectionChangedDelay < _selectionChangedBuffer && ++_selectionChangedDelay == _selectionChangedBuffer)
            {
                FireEvent(BufferedSelectionChanged, latestSel);
            }
            else if (_selectionContentsChangedDelay < _selectionContentsChangedBuffer && ++_selectionContentsChangedDelay == _selectionContentsChangedBuffer)
            {
                FireEvent(BufferedSelectionContentsChanged, latestSel);
            }
        }

        /// <summary>
        /// What the selection's active cell holds (its formula and contents); null without one.
        /// </summary>
        private static string Contents(OfficeSelectionInfoBase selection)
        {
            var cell = selection as IActiveCellInfo;
            return cell == null ? null : cell.Formula + "\n" + cell.CellContents;
        }

        public void InvalidatePreviousSelection()
        {
            _prevSelection = null;
        }

        protected virtual bool IsSameSelection(OfficeSelectionInfoBase previous, OfficeSelectionInfoBase latest)
        {
            return previous.IsSameAs(latest);
        }

        protected virtual OfficeSelectionInfoBase GetSelection()
        {
            return ExcelSelectionInfoFactory.NewExcelSelectionInfo(_excelApplication);
        }
    }

    /// <summary>
    /// An Excel monitor that reports a selected range as the whole range rather than its active
    /// cell.
    /// </summary>
    public class ExcelRangeMonitor : ExcelMonitor
    {
        public ExcelRangeMonitor(ExcelApplication excelApplication) : base(excelApplication)
        {
        }

        public ExcelRangeMonitor(ExcelApplication excelApplication, int selChangeDelay) : base(excelApplication, selChangeDelay)
        {
        }

        protected override OfficeSelectionInfoBase GetSelection()
        {
            return ExcelSelectionInfoFactory.NewExcelSelectionInfoRange(_excelApplication);
        }
    }

    /// <summary>
    /// A range monitor that also reports a move of the active cell inside the same range.
    /// </summary>
    public class ExcelRangeAndActiveCellMonitor : ExcelRangeMonitor
    {
        public ExcelRangeAndActiveCellMonitor(ExcelApplication excelApplication) : base(excelApplication)
        {
        }

        public ExcelRangeAndActiveCellMonitor(ExcelApplication excelApplication, int selChangeDelay) : base(excelApplication, selChangeDelay)
        {
        }

        protected override bool IsSameSelection(OfficeSelectionInfoBase previous, OfficeSelectionInfoBase latest)
        {
            if (!base.IsSameSelection(previous, latest))
            {
                return false;
            }

            var previousCell = previous as IActiveCellInfo;
            var latestCell = latest as IActiveCellInfo;
            return previousCell == null || latestCell == null || previousCell.Address == latestCell.Address;
        }
    }
}
