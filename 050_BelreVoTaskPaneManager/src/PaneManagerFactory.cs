/*
 * Creates one PaneManager for the process and caches it, choosing the subclass from the host
 * Office application name. It also stores the new manager in Globals.PaneManager.
 */
using BelreVo.TaskPane.Lib;
using System;

namespace BelreVo.TaskPane.Manager
{
    public static class PaneManagerFactory
    {
        /// <summary>
        /// Stays null until a supported host is detected, and is never replaced once set.
        /// </summary>
        private static PaneManager _manager = null;

        public static PaneManager GetTaskPaneManager()
        {
            return GetTaskPaneManager(false);
        }

        /// <summary>
        /// Only the suppressLoadOnInit value of the first successful call takes effect; later calls
        /// return the cached manager and ignore the flag. If suppression is wanted, the
        /// parameterless overload, which passes false, must not run first.
        /// </summary>
        public static PaneManager GetTaskPaneManager(bool suppressLoadOnInit)
        {
            if (_manager == null)
            {
                if (Globals.OfficeAppInfo.Name == "Outlook")
                {
                    _manager = new OutlookPaneManager(suppressLoadOnInit);
                }
                else if (Globals.OfficeAppInfo.Name == "Microsoft Excel")
                {
                    _manager = new ExcelPaneManager(suppressLoadOnInit);
                }
                else if (Globals.OfficeAppInfo.Name == "Microsoft PowerPoint")
                {
                    _manager = new PowerPointPaneManager(suppressLoadOnInit);
                }
                else if (Globals.OfficeAppInfo.Name == "Microsoft Word")
                {
                    _manager = new WordPaneManager(suppressLoadOnInit);
                }
                else
                {
                    // Leaves _manager null, so every later call repeats the name checks and throws
                    // again.
                    throw new NotSupportedException("Sidebar is only supported in MS Excel/Word/PPT/Outlook. None of these Office Applications has been detected");
                }
                // Happens only when the manager is first created.
                Globals.PaneManager = _manager;
            }
            return _manager;
        }
    }
}
