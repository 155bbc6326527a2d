using System;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Runs actions of other COI components through the director.
    /// </summary>
    public static class Coi
    {
        /// <summary>
        /// Posts an event with the ActionID to the director, which hands it to the component that
        /// handles it; failures are logged.
        /// </summary>
        public static void ExecuteCoiAction(string actionID)
        {
            try
            {
                ICoiEvent coiEvent = new CoiEventImplClass();
                coiEvent.ActionID = actionID;
                Globals.CoiDirector.PostCoiEvent(coiEvent);
                TPLogger.LogSidebarEvent("CoiAction." + actionID);
            }
            catch (Exception e)
            {
                TPLogger.Error("Could not run the action " + actionID, e);
            }
        }
    }
}
