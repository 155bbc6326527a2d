/*
 * Describes the changes a calendar sync can make to Outlook items as small immutable command
 * objects: create an item from source data in a folder, update an existing item with new data, or
 * delete an item. Each subclass fixes its own ActionType, so code holding the base type can tell
 * which subclass it has.
 */
using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.Chronos.Services.Sync
{
    internal abstract class CalendarItemAction
    {
        public abstract CalendarItemActionType ActionType { get; }
    }

    internal class CreateCalendarItemAction : CalendarItemAction
    {
        /// <summary>
        /// Key of the folder that receives the new item; no item exists yet, so there is no subject
        /// key.
        /// </summary>
        private readonly OutlookObjKey _destFolderKey;
        private readonly IAppointmentData _srcAppointmentData;
        
        public OutlookObjKey DestFolderKey
        {
            get
            {
                return _destFolderKey;
            }
        }

        public IAppointmentData SrcAppointmentData
        {
            get
            {
                return _srcAppointmentData;
            }
        }

        public override CalendarItemActionType ActionType
        {
            get
            {
                return CalendarItemActionType.CreateItem;
            }
        }

        public CreateCalendarItemAction(OutlookObjKey destFolderKey, IAppointmentData srcAppointmentData)
        {
            _destFolderKey = destFolderKey;
            _srcAppointmentData = srcAppointmentData;
        }
    }

    internal class UpdateCalendarItemAction : CalendarItemAction
    {
        /// <summary>
        /// Identifies the existing Outlook item that the appointment data is applied to.
        /// </summary>
        private readonly OutlookObjKey _subjectItemKey;
        private readonly IAppointmentData _appointmentData;

        public OutlookObjKey SubjectItemKey
        {
            get
            {
                return _subjectItemKey;
            }
        }

        public IAppointmentData AppointmentData
        {
            get
            {
                return _appointmentData;
            }
        }

        public override CalendarItemActionType ActionType
        {
            get
            {
                return CalendarItemActionType.UpdateItem;
            }
        }

        public UpdateCalendarItemAction(OutlookObjKey subjectItemKey, IAppointmentData appointmentData)
        {
            _subjectItemKey = subjectItemKey;
            _appointmentData = appointmentData;
        }
    }

    internal class DeleteCalendarItemAction : CalendarItemAction
    {
        /// <summary>
        /// A delete needs only the key of the item; it carries no appointment data.
        /// </summary>
        private readonly OutlookObjKey _subjectItemKey;
        
        public OutlookObjKey SubjectItemKey
        {
            get
            {
                return _subjectItemKey;
            }
        }

        public override CalendarItemActionType ActionType
        {
            get
            {
                return CalendarItemActionType.DeleteItem;
            }
        }

        public DeleteCalendarItemAction(OutlookObjKey subjectItemKey)
        {
            _subjectItemKey = subjectItemKey;
        }
    }
}
