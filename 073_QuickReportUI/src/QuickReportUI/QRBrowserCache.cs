/*
 * Keeps a process-wide static map from instance name to a cached browser entry. Asking for a name
 * creates the entry on first use and returns the same entry afterwards, until RemoveInstance drops
 * it. Each entry holds a browser control, a title, a load flag and a first-run flag that callers
 * set after the first execution.
 */
using System.Collections.Generic;
using BelreVo.Platform.Browser;

namespace QuickReportUI
{
    class QRBrowserCacheInstance
    {
        public BrowserControl browserControl;
        public string Title = "";

        /// <summary>
        /// Starts true, and only SetExecutedFirstTime clears it. AlreadyExecuted reports the
        /// opposite value.
        /// </summary>
        private bool isFirstTime = true;

        public QRBrowserCacheInstance(string name)
        {
            this.browserControl = new BrowserControl();
            this.isFirstTime = true;
            this.LoadEnded = false;
            this.Name = name;

        }

        public void SetExecutedFirstTime()
        {
            this.isFirstTime = false;
        }

        public bool AlreadyExecuted()
        {
            return !this.isFirstTime;
        }


        public string Name
        {
            get;
            private set;
        }

        public bool LoadEnded
        {
            get;
            set;
        }
    }

    class QRBrowserCache
    {
        static private Dictionary<string, QRBrowserCacheInstance> instances;

        /// <summary>
        /// The map is created on first use. Lookup is by exact key, so names differing only in case
        /// get separate entries.
        /// </summary>
        static public QRBrowserCacheInstance GetBrowserInstance(string instanceName)
        {
            if (instances == null)
            {
                instances = new Dictionary<string, QRBrowserCacheInstance>();
            }

            if (!instances.ContainsKey(instanceName))
            {
                instances.Add(instanceName, new QRBrowserCacheInstance(instanceName));
            }
            return instances[instanceName];
        }

        /// <summary>
        /// Removing an unknown name, or removing before any instance exists, does nothing.
        /// </summary>
        static public void RemoveInstance(string instanceName)
        {
            if (instances != null)
            {
                instances.Remove(instanceName);
            }

        }


    }
}
