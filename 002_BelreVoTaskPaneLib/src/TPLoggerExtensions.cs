using System;
using System.Runtime.CompilerServices;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// An exception logged as an error of the sidebar's log (TPLogger), with the caller's place.
    /// </summary>
    public static class TPLoggerExtensions
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void TPLogError(this Exception exception, [CallerFilePath] string callerFile = null, [CallerLineNumber] int callerLine = 0, [CallerMemberName] string callerMember = null)
        {
            TPLogger.Error(exception, callerFile, callerLine, callerMember);
        }
    }
}
