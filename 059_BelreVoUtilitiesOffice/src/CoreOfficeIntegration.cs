/*
 * Extension helpers for sending actions to the COI director and for reading properties from COI
 * events. SubmitAction builds a new in-process event, sets its action ID and any extra properties,
 * then either hands it to the director's batching interface or posts it directly. Every failure is
 * logged rather than thrown. The TryGet helpers read a named property only when the event supports
 * an existence check.
 */
using System;
using System.Collections.Generic;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office
{
    public static class CoreOfficeIntegration
    {
        public static void SubmitAction(
            this ICoiDirectorInternal director,
            string action,
            bool requireCaccess = true,
            Dictionary<string, object> additionalProperties = null)
        {
            try
            {
                // A null or empty action is logged and dropped before any COM object is created.
                if (String.IsNullOrEmpty(action))
                {
                    Log.Warn("Attempted to submit a null or empty COI action");
                    return;
                }


                var coiEvent = CoCreateInstanceInProc.Create<ICoiEvent2>(typeof (CoiEventImplClass).GUID);
                coiEvent.ActionID = action;
                // A null dictionary adds nothing to the event.
                coiEvent.AddProperties(additionalProperties);

                // separate route for COI stuff that requires COI batching
                if (requireCaccess)
                {
                    // The batched route needs the director to also implement ICoiDirectorBatcher.
                    // If it does not, the event is dropped after an error is logged.
                    var batcher = director as ICoiDirectorBatcher;
                    if (batcher == null)
                    {
                        Log.Error("Unable to retrieve ICoiDirectorBatcher interface while submitting " + action);
                        return;
                    }

                    batcher.SubmitEvent(coiEvent);
                }
                else
                {
                    director.PostCoiEvent(coiEvent);
                }
            }
            catch (Exception e)
            {
                // Exceptions, including those from creating the event, are logged with the action
                // name, and the caller gets no signal that the submit failed.
                Log.Error("Unable to submit COI action: " + action, e);
            }
        }


        public static void AddProperties(this ICoiEvent2 evt, Dictionary<string, object> properties)
        {
            if (properties == null)
                return;

            foreach (var kvP in properties)
                evt.SetProperty(kvP.Key, kvP.Value);
        }

        /// <summary>
        /// Returns false, with a null result, for events that implement only ICoiEvent, because
        /// PropertyExists exists only on ICoiEvent2.
        /// </summary>
        public static bool TryGetCoiEventProp(this ICoiEvent evt, string name, out object result)
        {
            result = null;

            var evt2 = evt as ICoiEvent2;
            if ((evt2 == null) || !evt2.PropertyExists(name))
                return false;

            result = evt.GetProperty(name);
            return true;
        }

        public static bool TryGetCoiEventPropString(this ICoiEvent evt, string name, out string result)
        {
            result = null;
            object resultObject;
            if (!evt.TryGetCoiEventProp(name, out resultObject))
                return false;

            // A property that exists but holds null still returns true, with a null string.
            result = resultObject != null ? resultObject.ToString() : null;
            return true;
        }
    }
}
