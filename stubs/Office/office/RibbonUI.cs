// Stands in for Office: the loaded ribbon, which Office hands to the customUI's onLoad callback.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("000C03A7-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IRibbonUI
    {
        /// <summary>Makes Office call the control's callbacks again before it next shows it.</summary>
        [DispId(2)]
        void InvalidateControl(string ControlID);
    }

    /// <summary>The ribbon: tells whoever shows it which controls to ask their callbacks about again.</summary>
    public class RibbonUIClass : IRibbonUI
    {
        public event Action<string> ControlInvalidated;

        public void InvalidateControl(string ControlID)
        {
            ControlInvalidated?.Invoke(ControlID);
        }
    }
}
