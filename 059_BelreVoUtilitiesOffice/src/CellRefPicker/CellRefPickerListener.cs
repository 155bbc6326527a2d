/*
 * Intercepts key-down messages for the picker's text box window before the text box sees them.
 * Keys that IsKeyHandledByRefPicker keeps go on to the text box. The rest are posted to Excel's
 * window after Excel is brought to the foreground, so navigation keys move the sheet selection,
 * which the form then picks up. Left and Up are dropped instead when WillStayOnSheet finds no
 * visible column or row before the active cell.
 */
using System;
using System.Windows.Forms;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;

namespace BelreVo.Utilities.Office.CellRefPicker
{
    public class CellRefPickerListener : NativeWindow, IDisposable
    {
        private const int WmKeyDown = 0x0100;

        private readonly ExcelApplication _excelApplication;
        private bool _disposed;
        /// <summary>
        /// The form sets this true when the text box is clicked and false when Excel's selection
        /// changes.
        /// </summary>
        public bool HandleLeftRightKeys { get; set; }
        public CellRefPickerListener(IntPtr handle, ExcelApplication excelApplication)
        {
            _excelApplication = excelApplication;
            try
            {
                // A failure here is only logged, and the text box then stays unhooked, so keys
                // reach it normally.
                AssignHandle(handle);
            }
            catch(Exception ex)
            {
                OfficeLogger.Error("Exception assigning cell ref picker handle: " + ex.Message);
            }
        }

        ~CellRefPickerListener()
        {
            Dispose(false);
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Releases the hooked handle at most once, whether called from Dispose or from the
        /// finalizer.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                ReleaseHandle();
            }
            _disposed = true;
        }

        // USE THIS FOR KEY DOWNS
        protected override void WndProc(ref Message m)
        {
            try
            {
                if (m.Msg == WmKeyDown)
                {
                    int intKeyCode = ((int)m.WParam);
                    if (!IsKeyHandledByRefPicker(intKeyCode))
                    {
                        // A Left or Up that cannot reach a visible cell is swallowed, so it
                        // reaches neither Excel nor the text box.
                        if (!WillStayOnSheet(intKeyCode))
                        {
                            return;
                        }
                        // The key is posted with its original parameters to Excel's window and is
                        // not passed on to the text box.
                        WinApi.SetForegroundWindow(_excelApplication.Hwnd);
                        WinApi.PostMessage(_excelApplication.Hwnd, Convert.ToUInt32(m.Msg), m.WParam, 
                                           m.LParam);
                        return;
                    }
                }
                base.WndProc(ref m);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns true for any key other than Left and Up, when there is no active cell or sheet,
        /// and on error. Otherwise it scans the columns (Left) or rows (Up) before the active cell
        /// toward the first one and returns true at the first that is not hidden. With the active
        /// cell in column 1 the loop never runs, so the result is false.
        /// </summary>
        private bool WillStayOnSheet(int keyCode)
        {
            try
            {
                var keyEnum = (WinApi.VirtualKeyCodes) keyCode;
                bool bLeft = keyEnum == WinApi.VirtualKeyCodes.VK_LEFT;
                bool bUp = keyEnum == WinApi.VirtualKeyCodes.VK_UP;
                if (!bLeft && !bUp)
                {
                    return true;
                }

                if (_excelApplication.ActiveCell == null || _excelApplication.ActiveWorksheet == null)
                {
                    return true;
                }

                var ws = _excelApplication.ActiveWorksheet;
                int index = bLeft ? _excelApplication.ActiveCell.Column : _excelApplication.ActiveCell.Row;
                for (int i = index - 1; i > 0; i--)
                {
                    dynamic tmpRange = bLeft ? ws.Cells[index, i] : ws.Cells[i, index];
                    dynamic tmpHidden = bLeft ? tmpRange.EntireColumn : tmpRange.EntireRow;
                    if (!tmpHidden.Hidden)
                    {
                        return true;
                    }
                }
                return false;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
                return true;
            }
        }

        /// <summary>
        /// With Ctrl held, every key goes to Excel. Otherwise the text box keeps the listed keys,
        /// codes from '0' up to VK_DIVIDE such as digits and letters, and VK_OEM_1 through
        /// VK_OEM_3, plus Left and Right when HandleLeftRightKeys is set. Codes below '0', such as
        /// arrows, Tab or Home, go to Excel.
        /// </summary>
        private bool IsKeyHandledByRefPicker(int keyCode)
        {
            var ctrlKeyValue = WinApi.GetKeyState(WinApi.VirtualKeyCodes.VK_CONTROL);
            if (ctrlKeyValue < 0) // high order bit check for down-ness
            {
                return false;
            }
            var keyEnum = (WinApi.VirtualKeyCodes)keyCode;
            if (HandleLeftRightKeys && (keyEnum == WinApi.VirtualKeyCodes.VK_LEFT 
                                     || keyEnum == WinApi.VirtualKeyCodes.VK_RIGHT))
            {
                return true;
            }

            switch (keyEnum)
            {
                case WinApi.VirtualKeyCodes.VK_SHIFT:
                case WinApi.VirtualKeyCodes.VK_ESCAPE:
                case WinApi.VirtualKeyCodes.VK_CAPITAL:
                case WinApi.VirtualKeyCodes.VK_RETURN:
                case WinApi.VirtualKeyCodes.VK_DELETE:
                case WinApi.VirtualKeyCodes.VK_BACK:
                case WinApi.VirtualKeyCodes.VK_F4:
                    break;
                default:
                    if (keyCode < '0' || keyEnum > WinApi.VirtualKeyCodes.VK_DIVIDE)
                    {
                        return keyCode >= (int)WinApi.VirtualKeyCodes.VK_OEM_1
                            && !(keyCode > (int)WinApi.VirtualKeyCodes.VK_OEM_3);
                    }
                    break;
            }
            return true;
        }

    }
}
