// Stands in for Office (Outlook): an exception to a recurring appointment. The stand-in's appointments do not recur.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("5D2DF300-5CF6-46F9-90D5-A9F5015BB798")]
    public interface Exception
    {
        DateTime OriginalDate { get; }
        bool Deleted { get; }
        AppointmentItem AppointmentItem { get; }
    }
}
