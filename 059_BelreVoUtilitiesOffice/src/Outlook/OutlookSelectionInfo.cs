/*
 * Wraps the item selected in an Outlook explorer so that it can be handled as Office selection
 * info: appointments, mails and any other item each get their own class on top of a shared base
 * that remembers the window the selection came from. Appointment and mail selections build a
 * string identifier once, in their constructor, and IsSameAs compares these identifiers ordinally.
 * OutlookMonitor relies on this to decide whether SelectionChanged should fire.
 */
using System;
using System.Text;

namespace BelreVo.Utilities.Office.Outlook
{
    public class OutlookSelectionInfoAppointment : OutlookSelectionInfoBase
    {
        private readonly Microsoft.Office.Interop.Outlook.AppointmentItem _selectedAppointmentItem;
        private readonly string _identifier;
        /// <summary>
        /// True only for a non-recurring appointment that has an organizer or whose MarkForDownload
        /// status is not olUnMarked; a recurring appointment is never accessible.
        /// </summary>
        private readonly bool _isAccessible;

        public override string Identifier
        {
            get { return _identifier; }
        }

        /// <summary>
        /// Gets a boolean indicator that specifies if appointment can be edited or modified
        /// </summary>
        public bool IsAccessible
        {
            get { return _isAccessible; }
        }

        /// <summary>
        /// Generates an ID based on appointment information
        /// </summary>
        private string GenerateID(string interfaceID)
        {
            // Returns null when there is no appointment.
            if (_selectedAppointmentItem == null)
                return null;

            var sb = new StringBuilder();

            string id = null;
            // The EntryID is used only for accessible appointments; otherwise, or when it is
            // empty, the identifier falls back to interfaceID, which OutlookMonitor fills with the
            // current folder's EntryID, so two inaccessible appointments in the same folder
            // compare as the same selection.
            if (IsAccessible)
                id = _selectedAppointmentItem.EntryID;

            if (!string.IsNullOrEmpty(id))
                sb.Append(id);
            else
                sb.Append(interfaceID);

            return sb.ToString();
        }

        internal OutlookSelectionInfoAppointment(OutlookWindowRef activeWindow, string containerID, Microsoft.Office.Interop.Outlook.AppointmentItem selectedAppointmentItem) : base(activeWindow)
        {
            _selectedAppointmentItem = selectedAppointmentItem;
            try
            {
                _isAccessible = (!_selectedAppointmentItem.IsRecurring && (!string.IsNullOrEmpty(_selectedAppointmentItem.Organizer) || _selectedAppointmentItem.MarkForDownload != Microsoft.Office.Interop.Outlook.OlRemoteStatus.olUnMarked));
            }
            finally
            {
                // Because this runs in finally, the identifier is still generated if reading the
                // appointment properties throws, and the exception then still leaves the
                // constructor.
                _identifier = GenerateID(containerID);
            }
        }

        public override OfficeSelectionType Type
        {
            get { return OfficeSelectionType.Appointment; }
        }

        public override OfficeSelectionApplication Application
        {
            get { return OfficeSelectionApplication.Outlook; }
        }

        public override object SelectedObject
        {
            get { return _selectedAppointmentItem; }
        }

        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            // The type check comes before the cast; a selection of another type is never the same.
            if (compareObject.Type != OfficeSelectionType.Appointment)
                return false;

            if (!(compareObject as OutlookSelectionInfoAppointment is OutlookSelectionInfoAppointment other))
                return false;

            return string.CompareOrdinal(other.Identifier, Identifier) == 0;
        }
    }

    public abstract class OutlookSelectionInfoBase : OfficeSelectionInfoBase
    {
        private readonly OutlookWindowRef _activeWindow;

        public OutlookWindowRef WindowRef
        {
            get { return _activeWindow; }
        }

        internal OutlookSelectionInfoBase(OutlookWindowRef activeWindow)
        {
            _activeWindow = activeWindow;
        }
    }

    public class OutlookSelectionInfoMail : OutlookSelectionInfoBase
    {
        private readonly Microsoft.Office.Interop.Outlook.MailItem _selectedMailItem;
        private readonly string _identifier;

        internal OutlookSelectionInfoMail(OutlookWindowRef activeWindow, Microsoft.Office.Interop.Outlook.MailItem selectedMailItem) : base(activeWindow)
        {
            _selectedMailItem = selectedMailItem;
            // The mail's EntryID is read once here and not refreshed afterwards.
            _identifier = _selectedMailItem.EntryID;
        }

        public override OfficeSelectionType Type
        {
            get { return OfficeSelectionType.Mail; }
        }

        public override OfficeSelectionApplication Application
        {
            get { return OfficeSelectionApplication.Outlook; }
        }

        public override object SelectedObject
        {
            get { return _selectedMailItem; }
        }

        public override string Identifier
        {
            get { return _identifier; }
        }

        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            if (compareObject.Type != OfficeSelectionType.Mail)
                return false;

            if (!(compareObject as OutlookSelectionInfoMail is OutlookSelectionInfoMail other))
                return false;

            return string.CompareOrdinal(other._identifier, _identifier) == 0;
        }
    }

    public class OutlookSelectionInfoOther : OutlookSelectionInfoBase
    {
        private readonly object _selection;

        public OutlookSelectionInfoOther(OutlookWindowRef activeWindow, object selection) : base(activeWindow)
        {
            _selection = selection;
        }

        public override OfficeSelectionType Type
        {
            get { return OfficeSelectionType.Other; }
        }

        public override OfficeSelectionApplication Application
        {
            get { return OfficeSelectionApplication.Outlook; }
        }

        public override object SelectedObject
        {
            get { return _selection; }
        }
    }
}
