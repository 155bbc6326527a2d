/*
 * Exposes broadcast menu state to page script as promise functions under the broadcast namespace.
 * The functions cover menu visibility, the broadcast mode, the audit flag and the list of
 * available modes. Each handler either unpacks the script arguments or fills the result parameter,
 * and passes the work to the delegate.
 */
using BelreVo.Platform.Browser.JavascriptRegistration;
using System;

namespace BelreVo.Platform.Browser
{
    public class BroadcastMenuFunctions : FunctionNotary
    {
        private readonly BroadcastMenuFunctionsDelegate broadcastMenuFunctions;

        public BroadcastMenuFunctions(BroadcastMenuFunctionsDelegate broadcastMenuFunctions)
        {
            this.broadcastMenuFunctions = broadcastMenuFunctions;
        }

        /// <summary>
        /// shouldDisplayMenu is also the name of a function in the broadcast channels namespace,
        /// and only the namespace tells the two apart.
        /// </summary>
        private static string shouldDisplayMenu = "shouldDisplayMenu";
        private static string getBroadcastMode = "getBroadcastMode";
        private static string setBroadcastMode = "setBroadcastMode";
        private static string setAuditEnabled = "setAuditEnabled";
        private static string getAuditEnabled = "getAuditEnabled";
        private static string getAvailableBroadcastModes = "getAvailableBroadcastModes";

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
            registry.RegisterFunction(shouldDisplayMenu, JSNamespace.PromiseBroadcast, ShouldDisplayMenu);
            registry.RegisterFunction(getBroadcastMode, JSNamespace.PromiseBroadcast, GetBroadcastMode);
            registry.RegisterFunction(setBroadcastMode, JSNamespace.PromiseBroadcast, SetBroadcastMode);
            registry.RegisterFunction(getAuditEnabled, JSNamespace.PromiseBroadcast, GetAuditEnabled);
            registry.RegisterFunction(setAuditEnabled, JSNamespace.PromiseBroadcast, SetAuditEnabled);
            registry.RegisterFunction(getAvailableBroadcastModes, JSNamespace.PromiseBroadcast, GetAvailableBroadcastModes);
        }

        private void ShouldDisplayMenu(Array arguments, ref object result)
        {
            result = this.broadcastMenuFunctions.ShouldDisplayMenu();
        }

        private void GetBroadcastMode(Array arguments, ref object result)
        {
            // The mode comes back as the string that the delegate produces.
            result = this.broadcastMenuFunctions.GetBroadcastMode();
        }

        private void SetBroadcastMode(Array arguments)
        {
            // A non-string argument becomes null, and the delegate decides what happens with an
            // unknown or null mode.
            var name = arguments.GetValue(0) as string;
            this.broadcastMenuFunctions.SetBroadcastMode(name);
        }

        private void GetAuditEnabled(Array arguments, ref object result)
        {
            result = this.broadcastMenuFunctions.GetAuditEnabled();
        }

        private void SetAuditEnabled(Array arguments)
        {
            // Convert.ToBoolean accepts bools, numbers and the strings "true" and "false". For
            // example, 0 gives false, 1 gives true and a null argument gives false.
            var enabled = Convert.ToBoolean(arguments.GetValue(0));
            this.broadcastMenuFunctions.SetAuditEnabled(enabled);
        }

        private void GetAvailableBroadcastModes(Array arguments, ref object result)
        {
            result = this.broadcastMenuFunctions.GetAvailableBroadcastModes();
        }
    }
}
