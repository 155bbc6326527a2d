/*
 * Loads one FactSearchMenuItemConfig on a background worker and holds it in a static singleton.
 * Init must be called once before GetConfig; it creates the instance and starts the fetch,
 * GetConfig returns null until the completion handler stores the result, and Release drops the
 * instance so Init may be called again. Loaded turns true once a config is stored, while
 * Unavailable turns true only if the completion handler itself threw.
 */
using BelreVo.TaskPane.Lib;
using System;
using System.ComponentModel;

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    /// <summary>
    ///  Static class to manage and share common instances of Search Menu Item Configs (really Structures)
    ///  and helper functions, downloads resource file and parses it.
    /// </summary>
    public class FactSearchMenuItemConfigFactory
    {
        private static FactSearchMenuItemConfigFactory _singleton;

        private FactSearchMenuItemConfig _menuItemConfig;

        public static bool Inited => _singleton != null;
        public static bool Loaded => _singleton != null && _singleton._menuItemConfig != null;
        public static bool Unavailable => _singleton != null && _singleton.FetchFailed;


        public static void Init(Func<object> getMenuItemStreamDelegate, Action<bool> loadCompleteAction)
        {
            if (_singleton != null) throw new Exception("Already inited.");
            _singleton = new FactSearchMenuItemConfigFactory();
            _singleton.LaunchFetch(getMenuItemStreamDelegate, loadCompleteAction);
        }

        public static FactSearchMenuItemConfig GetConfig()
        {
            if (!Inited) throw new Exception("Not inited");

            return _singleton._menuItemConfig;
        }

        public static void Release()
        {
            _singleton = null;
        }


        public bool FetchFailed { get; protected set; }

        protected FactSearchMenuItemConfigFactory()
        {
        }

        protected void LaunchFetch(Func<object> getMenuItemStreamDelegate, Action<bool> loadProcessFinishedAction)
        {
            BackgroundWorker bw = new ContextCheckingBackgroundWorker();
            // Runs off the calling thread; a failing constructor or Fetch is logged and yields a
            // null result, which leaves FetchFailed false and reports false to the callback.
            bw.DoWork += (o, e) =>
            {
                FactSearchMenuItemConfig menuItemConfig = null;
                try
                {
                    menuItemConfig = new FactSearchMenuItemConfig(getMenuItemStreamDelegate);
                    menuItemConfig.Fetch();
                }
                catch (Exception ex)
                {
                    // Log this, but don't show it.
                    TPLogger.Error(ex);
                }

                e.Result = menuItemConfig;
            };

            bw.RunWorkerCompleted += (o, e) =>
            {
                try
                {
                    // A config already stored is kept, and the finally block still reports true.
                    if (_menuItemConfig != null) return;

                    // Reading e.Result throws if the work raised an error, landing in the catch
                    // that sets FetchFailed.
                    if (e.Result is FactSearchMenuItemConfig factSearchMenuConfig)
                    {
                        _menuItemConfig = factSearchMenuConfig;
                    }
                }
                catch (Exception ex)
                {
                    TPLogger.Error("Exception with completion handler for Context Manager Resources: " + ex);
                    FetchFailed = true;
                }
                finally
                {
                    // The callback runs on every path and receives whether a config is now stored.
                    if (loadProcessFinishedAction != null)
                    {
                        loadProcessFinishedAction(_menuItemConfig != null);
                    }
                }
            };

            bw.RunWorkerAsync();
        }
    }
}
