/*
 * Mutable record describing one sidebar event: a sequence number, the Outlook object it concerns,
 * its type and qualification, and an acknowledge flag.
 */
using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    public class SidebarInOutlookEvent
    {
        public int SeqNo { get; set; }

        public OutlookObjKey? SubjectObjKey { get; set; }

        public SidebarInOutlookEventType EventType { get; set; }

        public bool Acknowledge { get; set; }

        public SidebarInOutlookEventQualification Qualification { get; set; }
    }
}
