/*
 * Runs a command against a chart object through late-bound reflection. ObjectAction is the only
 * supported command. Its arguments go to the object's ObjectAction method, with null strings
 * replaced by empty ones, and an optional second ObjectAction call with action Refresh can follow.
 * The first call's return value is returned as a string, or as an empty string when it was null.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.Shims.Models;
using System.Reflection;

namespace BelreVo.OiRemote.PrimitiveHandlers.Helpers
{
    internal static class ActiveGraphCommandExecutor
    {
        internal static string ExecuteCommand(object alvatecChart, ActiveGraphCommandOptions options)
        {
            string? result = null;

            if (options.Command == "ObjectAction")
            {
                result = InvokeObjectAction(
                    alvatecChart,
                    options.ObjectName ?? "",
                    options.ActionFlag,
                    options.Action,
                    options.ActionArgument ?? ""
                )?.ToString() ?? "";
            }
            else
            {
                // Any other command throws before the chart is touched, so no refresh runs.
                throw new InvalidArgumentPrimitiveException("Unsupported ActiveGraph command: " + options.Command);
            }

            if (options.Refresh)
            {
                // The refresh runs after the main action, and its return value is discarded.
                InvokeObjectAction(alvatecChart, "", 0, "Refresh", "");
            }

            return result!;
        }

        private static object? InvokeObjectAction(object alvatecChart, string objectName, int actionFlag, string action, object actionArgument)
        {
            // InvokeMember binds by name at runtime, so a missing member or argument types that
            // don't fit surface as reflection exceptions from this call.
            return alvatecChart.GetType().InvokeMember(
                "ObjectAction",
                BindingFlags.InvokeMethod,
                null,
                alvatecChart,
                new object[] { objectName, actionFlag, action, actionArgument }
            );
        }
    }
}
