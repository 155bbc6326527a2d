/*
 * Exposes broadcast channel queries and channel selection to page script as promise functions
 * under the broadcast channels namespace. Each registered name maps to a private handler that
 * reads from or writes to the wrapped channels object. Query handlers set the result parameter,
 * while select and unselect take the channel name as their first argument and return nothing.
 */
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Browser.JavascriptRegistration;
using System;
using System.Linq;

namespace BelreVo.Platform.Browser
{
    public class BroadcastChannelsFunctions : FunctionNotary
    {
        private readonly BroadcastChannelsWrapper broadcastChannels;

        public BroadcastChannelsFunctions(BroadcastChannelsWrapper broadcastChannels)
        {
            this.broadcastChannels = broadcastChannels;
        }

        /// <summary>
        /// The script names are these strings, so the display query is registered as
        /// shouldDisplayMenu rather than shouldDisplayChannels.
        /// </summary>
        private static string shouldDisplayChannels = "shouldDisplayMenu";
        private static string getAvailableChannels = "getAvailableChannels";
        private static string getSelectedChannels = "getSelectedChannels";
        private static string selectChannel = "selectChannel";
        private static string unselectChannel = "unselectChannel";

        #region FunctionNotary implementation

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
            registry.RegisterFunction(shouldDisplayChannels, JSNamespace.PromiseBroadcastChannels, ShouldDisplayChannels);
            registry.RegisterFunction(getAvailableChannels, JSNamespace.PromiseBroadcastChannels, GetAvailableChannels);
            registry.RegisterFunction(getSelectedChannels, JSNamespace.PromiseBroadcastChannels, GetSelectedChannels);
            registry.RegisterFunction(selectChannel, JSNamespace.PromiseBroadcastChannels, SelectChannel);
            registry.RegisterFunction(unselectChannel, JSNamespace.PromiseBroadcastChannels, UnselectChannel);
        }

        #region Stub Functions

        private void ShouldDisplayChannels(Array arguments, ref object result)
        {
            result = broadcastChannels.ShouldDisplay;
        }

        /// <summary>
        /// The channel sequence is enumerated at call time, so script receives a snapshot of the
        /// channels available at that moment.
        /// </summary>
        private void GetAvailableChannels(Array arguments, ref object result)
        {
            // Convert to array to pass across Ax boundaries properly
            result = broadcastChannels.AvailableChannels.ToArray();
        }

        /// <summary>
        /// A snapshot of the selections at call time, so later changes are not reflected in the
        /// returned array.
        /// </summary>
        private void GetSelectedChannels(Array arguments, ref object result)
        {
            // Convert to array to pass across Ax boundaries properly
            result = broadcastChannels.SelectedChannels.ToArray();
        }

        private void SelectChannel(Array arguments)
        {
            // The name comes from the first argument, and a non-string value becomes null and is
            // passed on as null. An empty argument array makes GetValue(0) throw
            // IndexOutOfRangeException.
            var name = arguments.GetValue(0) as string;
            broadcastChannels.SelectChannel(name);
        }

        private void UnselectChannel(Array arguments)
        {
            // Reads its argument the same way SelectChannel does.
            var name = arguments.GetValue(0) as string;
            broadcastChannels.UnselectChannel(name);
        }

        #endregion

        #endregion
    }
}
