/*
 * Asks the server for its status code over a fresh ServiceProxy of its own, separate from the
 * shared one in SettingsAction. Any proxy it created is closed or aborted before returning.
 */
using System.ServiceModel;
using BelreVo.Utilities.Atlas.Settings;
using System;
// ReSharper disable InconsistentNaming

namespace BelreVo.Utilities.Atlas.Settings
{
    public static class Status
    {
        public static ServerStatus GetServerStatus()
        {
            // Stays Unknown when the call fails with anything other than
            // EndpointNotFoundException.
            var status = ServerStatus.Unknown;
            var proxy = (ServiceProxy) null;
            var aborted = false;
            try
            {
                proxy = new ServiceProxy();
                // The integer code is cast straight to ServerStatus, so a code with no matching
                // member is returned unchanged.
                status = (ServerStatus) proxy.MyChannel.GetStatusCode();
            }
            catch (EndpointNotFoundException)
            {
                // Any failure sends the proxy to Abort rather than Close in the finally block.
                aborted = true;
                status = ServerStatus.EndpointNotFound;
            }
            catch (Exception e)
            {
                aborted = true;
                Log.Error("Unexpected error checking server status: " + e.Message);
            }
            finally
            {
                if (proxy != null)
                {
                    try
                    {
                        if (aborted)
                            proxy.Abort();
                        else
                            proxy.Close();
                    }
                    catch (Exception e)
                    {
                        Log.Error("Error closing ServiceProxy", e);
                    }
                }
            }

            return status;
        }
    }
}
