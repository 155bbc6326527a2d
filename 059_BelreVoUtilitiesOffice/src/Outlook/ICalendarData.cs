/*
 * Exposes a calendar as a list of IAppointmentData items.
 */
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.Outlook
{
    public interface ICalendarData
    {
        IList<IAppointmentData> Appointments { get; }
    }
}
