/*
 * Static helpers: a lazily created and cached COI director, a Unix timestamp, and null-tolerant
 * readers for Office document property values. The director is created from its COM ProgID on the
 * first successful call and reused after that. A failed creation logs the error and returns null
 * without caching anything, so the next call tries again. The property readers never throw; they
 * turn failures into empty results.
 */
using System;
using BelreVo.Interop.CoiDirector;
using Microsoft.Office.Core;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office
{
    public static class OfficeUtilities
    {
        private static ICoiDirectorInternal _coiDirectorInternal;

        public static ICoiDirectorInternal GetCoiDirectorInternal()
        {
            try
            {
                // The assignment inside ?? caches the new instance; a failed creation throws
                // before the assignment, so the field stays null.
                return _coiDirectorInternal
                       ?? (_coiDirectorInternal =
                           (ICoiDirectorInternal)Activator.CreateInstance(Type.GetTypeFromProgID("BelreVo.CoiDirector")));
            }
            catch( Exception e )
            {
                 Log.Error("Unable to create instance of CoiDirector : " + e); return null;
            }
        }

        /// <summary>
        /// This is used from the unit tests, to test behavior when the
        /// COI Director can't be created.  It should not be used in any 
        /// other context.
        /// </summary>
        internal static void SetCoiDirectorInternalForUnitTests(ICoiDirectorInternal coiDirectorInternal)
        {
            // Replaces the cached instance, so later GetCoiDirectorInternal calls return it
            // without creating one; passing null makes the next call create a fresh instance.
            _coiDirectorInternal = coiDirectorInternal;
        }

        /// <summary>
        /// get the current UTC time as a Unix TimeStamp
        /// </summary>
        /// <returns>timestamp equal to the seconds from the unix epoch</returns>
        public static long GetUnixTimestamp()
        {
            // Subtracts the tick count of midnight 1 January 1970 from the current UTC tick count.
            // The cast drops the fraction, so 90.7 elapsed seconds give 90.
            var diffTime = new TimeSpan(DateTime.UtcNow.Ticks)
                           - new TimeSpan(new DateTime(1970, 1, 1).Ticks);
            return (long) (diffTime.TotalSeconds);
        }
        
        public static string GetDocumentPropertyValue(DocumentProperty property)
        {
            try
            {
                if( property == null)
                {
                    OfficeLogger.Error ("Null property parameter passed to GetDocumentPropertyValue");
                    return string.Empty;
                }
                
                // A null Value makes this call throw, which is caught below and gives an empty
                // string.
                return property.Value.ToString();
            }
            catch (Exception e)
            {
                // Read failures are logged at info level, whereas a null argument is logged as an
                // error.
                OfficeLogger.Info("Failed to get document property value.", e);
                return string.Empty;
            }
        }

        public static object GetDocumentPropertyObject(DocumentProperty property)
        {
            try
            {
                if (property == null)
                {
                    OfficeLogger.Error("Null property parameter passed to GetDocumentPropertyObject");
                    return null;
                }


                // Returns the raw value without conversion, which may be null.
                return property.Value;
            }
            catch (Exception e)
            {
                OfficeLogger.Info("Failed to get document property object.", e);
                return null;
            }
        }
    }
}
