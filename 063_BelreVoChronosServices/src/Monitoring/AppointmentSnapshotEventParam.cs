/*
 * Bundles a window reference, a snapshot string and an action into one event payload, and turns it
 * into JSON text and back with Newtonsoft.Json so the three values can travel as a single string.
 */
using BelreVo.Utilities.Office.Outlook;
using Newtonsoft.Json;

namespace BelreVo.Chronos.Services.Monitoring
{
    public class AppointmentSnapshotEventParam
    {
        public OutlookWindowRef WindowRef;
        public string AppointmentSnapshot;
        public AppointmentSnapshotAction Action;

        public AppointmentSnapshotEventParam(OutlookWindowRef windowRef, string appointmentSnapshot, AppointmentSnapshotAction action)
        {
            WindowRef = windowRef;
            AppointmentSnapshot = appointmentSnapshot;
            Action = action;            
        }

        public static string Serialize(AppointmentSnapshotEventParam appointmentSnapshotEventParam)
        {
            return JsonConvert.SerializeObject(appointmentSnapshotEventParam);
        }

        /// <summary>
        /// The caller names the result type, so this helper can read JSON written for this class or
        /// for another type.
        /// </summary>
        public static TEventParam DeSerialize<TEventParam>(string stream)
        {
            return JsonConvert.DeserializeObject<TEventParam>(stream);
        }
    }    
}
