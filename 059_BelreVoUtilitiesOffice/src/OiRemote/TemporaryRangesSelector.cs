/*
 * Selects a set of range addresses, runs a caller's action while they are selected, then puts back
 * the selection that was in place before. Arguments and Excel's state are checked up front. The
 * actual selection is delegated to the IExcelApplicationWrapper, and the earlier selection is
 * restored in a finally block, so it comes back even when the action throws.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.Utilities.Office.OiRemote
{
    public class TemporaryRangesSelector : ITemporaryRangesSelector
    {
        private readonly IExcelApplicationWrapper _excelApp;

        /// <summary>
        /// Creates a <see cref="TemporaryRangesSelector"/> instance with the passed <see cref="IExcelApplicationWrapper"/>
        /// used to select ranges temporarily.
        /// </summary>
        /// <param name="excelApp"></param>
        public TemporaryRangesSelector(IExcelApplicationWrapper excelApp)
        {
            _excelApp = excelApp;
        }

        /// <inheritdoc />
        public void SelectRanges(IEnumerable<string> addresses, Action action)
        {
            if (addresses == null) throw new ArgumentNullException(nameof(addresses));
            if (action == null) throw new ArgumentNullException(nameof(action));

            // The method refuses to run while a cell is being edited; this check comes before any
            // selection change, so nothing needs restoring.
            if (_excelApp.IsInEditMode)
            {
                throw new ExcelEditModeException("Excel application must not be in edit mode to select ranges.");
            }

            if (_excelApp.ActiveWorkbook == null)
            {
                throw new ExcelNoActiveWorkbookException("Could not select ranges because there is no active workbook.");
            }

            var addressList = addresses.ToList();
            if (addressList.Count == 0)
            {
                throw new ArgumentException("At least one address must be provided.", nameof(addresses));
            }

            // The previous selection is captured before the new one is made. SelectRangeAddresses
            // is called outside the try, so if it throws, the action never runs and nothing is
            // restored.
            var selectionsOriginallyInPlace = _excelApp.Selection;
            _excelApp.SelectRangeAddresses(addressList);

            try
            {
                action();
            }
            finally
            {
                // When there was no original selection, nothing is restored and the temporary
                // ranges stay selected.
                if (selectionsOriginallyInPlace != null)
                {
                    _excelApp.Selection = selectionsOriginallyInPlace;
                }                
            }
        }
    }
}
