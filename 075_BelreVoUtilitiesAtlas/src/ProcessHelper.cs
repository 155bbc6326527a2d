using Newtonsoft.Json;
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Utilities.Atlas
{
    public static class ProcessHelper
    {
        /// <summary>This method returns all Process instances matching the specified process name
        /// that are part of the current session.</summary>
        /// <param name="processName">The name of the process you want to find for the current user session.</param>
        /// <returns>An array of Process objects that are part of the current user session.</returns>
        public static Process[] GetProcessesForCurrentSessionByName(string processName)
        {
            Process[] processes = Process.GetProcessesByName(processName);

            int sessionId = System.Diagnostics.Process.GetCurrentProcess().SessionId;

            //list of processes for returning
            List<Process> filteredProcesses = new List<Process>();
            foreach (var process in processes)
            {
                if (process.SessionId == sessionId)
                {
                    filteredProcesses.Add(process);
                }
                else
                {
                    process.Dispose();
                }
            }

            return filteredProcesses.ToArray();
        }

        /// <summary>
        /// This method returns a value indicating whether a process with the given name is running in the same Windows session as the current process.
        /// </summary>
        /// <param name="processName">The name of the process (without ".exe") to check for.</param>
        /// <returns><c>true</c> if any matching processes are found in the same user session.</returns>
        public static bool ProcessExistsInCurrentSession (string processName)
        {
            var processList = GetProcessesForCurrentSessionByName(processName);
            bool bResult = processList.Count() > 0;
            
            // Dispose of any processes that are returned from GetProcessesForCurrentSessionByName
            foreach (var process in processList)
            {
                process.Dispose();
            }

            return bResult ;
        }


        /// <summary>
        /// Identifies a process and in a way that survives being serialized to JSON
        /// </summary>
        [JsonObject]
        public class ProcessIdentification
        {
            public string ProcessNameWithoutExtension;
            public int WindowsProcessId;
            public DateTime ProcessStartTime;

            public ProcessIdentification()
            {
            }

            public ProcessIdentification(string processName, int processId, DateTime startTime)
            {
                if (processName.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
                {
                    processName = processName.Substring(0, processName.Length - ".exe".Length);
                }
                ProcessNameWithoutExtension = processName;
                WindowsProcessId = processId;
                ProcessStartTime = startTime;
            }

            public static ProcessIdentification FromCurrentProcess()
            {
                using (var proc = Process.GetCurrentProcess())
                {
                    return new ProcessIdentification(proc.ProcessName, proc.Id, proc.StartTime);
                }
            }

            public override int GetHashCode()
            {
                return (ProcessNameWithoutExtension, WindowsProcessId, ProcessStartTime).GetHashCode();
            }
            public override string ToString()
            {
                return $"{ProcessNameWithoutExtension}.exe ({WindowsProcessId}) started at {ProcessStartTime} IS {(IsRunning() ? "" : "NOT")} running";
            }

            [DebuggerStepThrough]
            public virtual bool IsRunning()
            {
                try
                {
                    using (var proc = Process.GetProcessById(WindowsProcessId))
                    {
                        var startTime = proc.StartTime;
                        return startTime.Equals(ProcessStartTime);
                    }
                }
                catch (ArgumentException)
                {
                    // Process.GetProcessById throws an ArgumentException with the message
                    // "Process with an Id of N is not running." when there isn't a process
                    // matching the given identification
                    return false;
                }
                catch (System.ComponentModel.Win32Exception)
                {
                    // The start time of a process owned by another user or elevated process cannot be read
                    return false;
                }
                catch (InvalidOperationException)
                {
                    // The process exited before its start time could be read
                    return false;
                }
            }
        }
    }
}
