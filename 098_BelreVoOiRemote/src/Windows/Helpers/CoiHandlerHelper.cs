/*
 * Creates the COI library's factory type by reflection, asks it for a COI handler bound to the
 * current host application from OfficeApplicationGlobals, and returns that handler's new global.
 * Any failure goes to the optional log action and is rethrown wrapped in
 * InvalidOperationException, with the original as inner exception.
 */
using System;
using DMFactory;
using DMInterfaces.Pitchbook;
using BelreVo.OiRemote.Common.Services;

namespace BelreVo.OiRemote.Windows.Helpers
{
    public static class CoiHandlerHelper
    {
        public static IDMPreslinkPptPitchbookiGlobal GetPresLinkPptIGlobal(Action<Exception> logAction)
        {
            try
            {
                dynamic dmFactory = Activator.CreateInstance(Factory.GetCoiLibType());
                var dmCoiHandler = dmFactory.GetDMCoiHandler(OfficeApplicationGlobals.Instance.OfficeApp, true);
                return dmCoiHandler.NewGlobal();
            }
            catch (Exception ex)
            {
                if (logAction != null)
                {
                    logAction(ex);
                }

                throw new InvalidOperationException("Failed to create the DM COI handler for the current office application.", ex);
            }
        }
    }
}
