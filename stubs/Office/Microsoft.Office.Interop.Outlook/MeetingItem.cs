// Stands in for Office (Outlook): a meeting request or response. The stand-in receives none.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("5D0E06E9-DA21-49BC-819D-DDC7AB76E85F")]
    public interface MeetingItem
    {
        string Subject { get; }

        AppointmentItem GetAssociatedAppointment(bool AddToCalendar);
    }
}
