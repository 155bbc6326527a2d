// Stands in for Office: the loaded ribbon, which Office hands to the customUI's onLoad callback.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("A09EB8F1-1900-40D4-9519-1FE18F2BC4C2"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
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
