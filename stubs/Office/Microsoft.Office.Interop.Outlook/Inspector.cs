// Stands in for Office (Outlook): the window of one item, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("42BD10B2-FC9D-4BFA-B595-3EBE3236BC24")]
    public interface _Inspector
    {
        /// <summary>The item shown: a MailItem or an AppointmentItem.</summary>
        dynamic CurrentItem { get; }

        /// <summary>"Subject - Message" or "Subject - Appointment".</summary>
        string Caption { get; }

        void Close(OlInspectorClose SaveMode);
    }

    [ComImport, Guid("4856378E-B203-4C38-AE86-F7A75C87B53A")]
    public interface Inspector : _Inspector
    {
    }

    public class InspectorClass : Inspector
    {
        private readonly InspectorsClass _inspectors;

        internal InspectorClass(InspectorsClass inspectors, object item)
        {
            _inspectors = inspectors;
            CurrentItem = item;
        }

        public dynamic CurrentItem { get; }

        public string Caption
        {
            get
            {
                string subject = CurrentItem is MailItemClass mail ? mail.Subject : ((AppointmentItemClass)CurrentItem).Subject;
                string kind = CurrentItem is MailItemClass ? "Message" : "Appointment";
                return (string.IsNullOrEmpty(subject) ? "Untitled" : subject) + " - " + kind;
            }
        }

        public void Close(OlInspectorClose SaveMode)
        {
            ((IItem)CurrentItem).State.Close(SaveMode);
        }
    }
}
