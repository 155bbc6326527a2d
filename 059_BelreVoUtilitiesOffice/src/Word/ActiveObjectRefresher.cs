/*
 * Asks the director to refresh Word objects by posting a CoiEvent. Each method creates the event
 * in-process from the CoiEventImpl class id, sets an action ID and posts the event. The two
 * methods differ only in the action ID and in their logging. Exceptions are logged, not thrown. A
 * null event is skipped silently when refreshing all objects, but it is logged as an error when
 * refreshing a linked item.
 */
using System;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office.Word
{
    /// <summary>
    /// Wrapper class used for refreshing all active objects (AF's, FDSCharts) in a given Word Document
    /// </summary>
    public static class ActiveObjectRefresher
    {

        /// <summary>
        /// Read once from the interop class's GUID and reused for every event that is created.
        /// </summary>
        static readonly Guid CLSID_CoiEventImpl = typeof(BelreVo.Interop.CoiEvent.CoiEventImplClass).GUID;
    
        public static void RefreshAllActiveObjects(ICoiDirectorInternal coiDirector)
        {
            try
            {
                var coiEvent = CoCreateInstanceInProc.Create<ICoiEvent>(CLSID_CoiEventImpl);
                if (coiEvent != null)
                {
                    coiEvent.ActionID = "APW.UpdateAllAfAgWordPpt";
                    coiDirector.PostCoiEvent(coiEvent);
                }

            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }

        }

        /// <summary>
        /// Fires off a coiEvent to update the Linked Item clicked on
        /// </summary>
        public static void RefreshLinkedItem(ICoiDirectorInternal coiDirector)
        {
            try
            {
                var coiEvent = CoCreateInstanceInProc.Create<ICoiEvent>(CLSID_CoiEventImpl);
                if (coiEvent != null)
                {
                    coiEvent.ActionID = "RalroMexWord.UpdateShape";
                    coiDirector.PostCoiEvent(coiEvent);
                    // Logged only after PostCoiEvent returns without an exception.
                    OfficeLogger.Info("Linked Item Refreshed");
                }
                else
                {
                    OfficeLogger.Error("CoiEvent object is null. Failed to refresh linked item.");
                }

            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }
    }
}
