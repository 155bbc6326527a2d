// Stands in for Office (Outlook): how an appointment recurs. The stand-in's appointments do not recur.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("0751BEAA-38ED-40F1-9F27-087B2BC5EE5B")]
    public interface RecurrencePattern
    {
        Exceptions Exceptions { get; }
        DateTime PatternStartDate { get; }
        DateTime PatternEndDate { get; }

        AppointmentItem GetOccurrence(DateTime StartDate);
    }
}
