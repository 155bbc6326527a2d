using System;
using System.Runtime.InteropServices;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Outlook;
using Microsoft.Office.Interop.Outlook;

namespace BelreVo.Chronos.Services
{
    /// <summary>
    /// Folder query matching the appointments that carry the Chronos id user property
    /// </summary>
    public class ChronosOutlookFolderQuery : IFolderQuery
    {
        /// <summary>
        /// The name of the Outlook user property that holds the Chronos id on each synced
        /// appointment.
        /// </summary>
        private string _uidPropName;
        
        /// <summary>
        /// Creates a ChronosOutlookAppointment Filter
        /// </summary>
        /// <param name="uidPropName"></param>
        public ChronosOutlookFolderQuery(string uidPropName)
        {
            _uidPropName = uidPropName;
        }
        
        /// <summary>
        /// Exposes the internal Query String for appointments
        /// </summary>
        public string QueryString
        {
            get
            {
                // DASL filter in the public strings property namespace; it matches only items
                // where the named user property exists, so appointments without an id are skipped
                // by the folder query.
                return "@SQL= (NOT(\"http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/" + _uidPropName + "\" IS NULL))";
            }
        }

        /// <summary>
        /// Determines the appointment id
        /// </summary>
        /// <param name="oomApptItem"></param>
        /// <returns></returns>
        public string DetermineId(AppointmentItem oomApptItem)
        {
            string chronosId = null;
            UserProperties currUserProperties = null;
            UserProperty currUserProperty = null;
            try
            {
                currUserProperties = oomApptItem.UserProperties;
                // Find returns null when the property is absent; the following dereference then
                // throws, and the catch turns that into a logged error and a null id.
                currUserProperty = currUserProperties.Find(_uidPropName);
                // A property value that is not a string also yields null.
                chronosId = currUserProperty.Value as string;
            }
            catch (System.Exception e)
            {
                OfficeLogger.Error("Unable to fetch id: " + e);
            }
            finally
            {
                // COM wrappers are released innermost first, in the finally block, so they are
                // released whether or not the lookup succeeded.
                if (currUserProperty != null)
                {
                    Marshal.ReleaseComObject(currUserProperty);
                }
                if (currUserProperties != null)
                {
                    Marshal.ReleaseComObject(currUserProperties);
                }
            }

            // Null means either no id or a failed lookup; callers cannot tell the two apart.
            return chronosId;
        }
    }
}
