/*
 * Launches a named application through a new BelreVo_APIClass instance on each call, passing the
 * parsed arguments by reference and returning the result unchanged to the JavaScript caller.
 */
using BelreVo.Interop.BelreVo_API;

namespace BelreVo.Platform.Browser
{
    public class RunAppHandler
    {
        public static object RunApp(RunAppArguments arguments)
        {
            BelreVo_APIClass Fs_ApiShell = new BelreVo_APIClass();
            Fs_ApiShell.Internal("BrowserComponent internal");

            string appName = arguments.AppName;
            object[] appArguments = arguments.AppArguments;
            return Fs_ApiShell.RunApplication(appName, ref appArguments);
        }
    }
}
