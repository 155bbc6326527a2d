/*
 * Detects a running instance of this program through a named mutex and can bring that instance's
 * window to the front. The process that creates the mutex owns it and reports IsSingletonProcess
 * as true. Dispose releases the mutex so a later process can own it. ActivateProcess lets another
 * instance hand focus to the running one.
 */
using System.Collections.Generic;
using System.Reflection;
using System.Threading;
using BelreVo.SDM.Lib.Models;
using System.Linq;

namespace BelreVo.SDM.Lib.Utilities
{
    using System;
    using System.Diagnostics;

    public class SingletonProcess : IDisposable
    {
        private const int SwRestore = 9;
        private const string MutexName = @"{57FC1C2F-2805-4031-86D7-09DBD1BA3DEF}";

        private readonly Mutex _processMutex;
        private bool _owned;

        public SingletonProcess()
        {
            // _owned is the createdNew result: true only when this call created the mutex, and
            // then the constructing thread owns it.
            _processMutex = new Mutex(true, MutexName, out _owned);
        }

        public bool IsSingletonProcess
        {
            get { return _owned; }
        }

        ~SingletonProcess()
        {
            // ReleaseMutex must run on the owning thread, so release through Dispose on that
            // thread, not the finaliser. Here only the handle is closed.
            if (_processMutex != null)
                _processMutex.Dispose();
        }

        internal void ActivateProcess()
        {
            // Other processes are matched by the executing assembly's name, and this process is
            // excluded by id.
            IEnumerable<Process> processes = GetOtherSdmProcesses();
            foreach (var proc in processes)
            {
                var toBeActivated = proc.MainWindowHandle;
                if (Import.IsIconic(toBeActivated))
                {
                    // 9 is the ShowWindow command that restores a minimized window before it is
                    // brought to the foreground.
                    Import.ShowWindowAsync(toBeActivated, SwRestore);
                }

                Import.SetForegroundWindow(toBeActivated);

                // if there are multiple instances, we only activate one of them
                break;
            }
        }

        private static IEnumerable<Process> GetOtherSdmProcesses()
        {
            var proc = Process.GetCurrentProcess();

            return Process.GetProcessesByName(Assembly.GetExecutingAssembly().GetName().Name)
                    .Where(otherProc => proc.Id != otherProc.Id).ToList();
        }
        private void Release()
        {
            // Clearing _owned turns a repeated Dispose into a no-op instead of a second
            // ReleaseMutex.
            if (_owned)
            {
                _processMutex.ReleaseMutex();
                _owned = false;
            }
        }

        #region IDisposable

        public void Dispose()
        {
            Release();
            GC.SuppressFinalize(this);
        }

        #endregion // end of IDisposable
    }
}
