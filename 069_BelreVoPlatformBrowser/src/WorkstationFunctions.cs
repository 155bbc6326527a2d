/*
 * Lets JavaScript write one usage entry to the Atlas logger under the app log stamp given at
 * construction.
 */
using System;
using BelreVo.Interop.AtlasLogging;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    internal class WorkstationFunctions : FunctionNotary
    {
        private static class JSHook
        {
            public static readonly string WriteLog = "writeToAtlasLog";
        }

        /// <summary>
        /// The default logger is always replaced by the constructor argument, because the property
        /// initializer runs before the constructor body.
        /// </summary>
        internal IAtlasLogger AtlasLogger { get; set; } = new AtlasLoggerClass();
        private readonly string appLogStamp;

        public WorkstationFunctions(string appLogStamp, IAtlasLogger atlasLogger)
        {
            this.appLogStamp = appLogStamp;
            this.AtlasLogger = atlasLogger;
        }

        private void JSWriteToLog(Array arguments, ref object result)
        {
            var objArguments = arguments as object[];
            // Needs at least two strings at the start of an object array; anything after them is
            // ignored. For example, ["click", "save"] logs the row {"click", "save"} and returns
            // true, while ["click"] or [1, "save"] logs nothing and returns false.
            if (objArguments != null && objArguments.Length >= 2 &&  objArguments[0] is string && objArguments[1] is string)
            {
                // The two strings become a single row of a 1x2 array.
                Array logTuples = new string[,] { { objArguments[0] as string, objArguments[1] as string } };
                AtlasLogger.LogUsage(appLogStamp, ref logTuples);

                result = true;
            }
            else
            {
                result = false;
            }
        }

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
            registry.RegisterFunction(JSHook.WriteLog, JSNamespace.PromisesWorkstation, JSWriteToLog);
        }
    }
}
