/*
 * Finds processes by name within the caller's Windows session, and sends a text message to a local
 * named pipe. Each lookup disposes every Process object it does not hand back.
 * GetProcessesForCurrentSessionByName returns its matches undisposed, so disposing them is left to
 * the caller.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO.Pipes;
using System.Text;
using EvtaTra.Utilities;

namespace DMUtilities
{
    public class ProcessThreadingHelper
    {
        public static int GetProcessId(string processName)
        {
            var processes = GetProcessesForCurrentSessionByName(processName);

            // see if the process is found
            if (processes.Length == 0)
                return 0;

            // When several processes match, the first in array order wins, and all of them are
            // disposed once its Id is read; a result of 0 means none was found.
            var result = processes[0].Id;
            foreach (var p in processes)
                p.Dispose();
            return result;
        }

        public static Process[] GetProcessesForCurrentSessionByName(string processName)
        {
            var resultantProcesses = new List<Process>();
            var processes = Process.GetProcessesByName(processName);
            var currentSessionId = Process.GetCurrentProcess().SessionId;

            foreach (var process in processes)
            {
                if (process.SessionId == currentSessionId)
                {
                    resultantProcesses.Add(process); // don't dispose this one
                }
                else
                {
                    process.Dispose();
                }
            }

            return resultantProcesses.ToArray();
        }

        public static void SendToNamedPipe(string message, string pipeId)
        {
            try
            {
                // Encoding.Default is the platform's default encoding, so the reading side must
                // decode with that same encoding.
                var buffer = Encoding.Default.GetBytes(message);
                using (var clientStream = new NamedPipeClientStream(pipeId))
                {
                    // Waits up to one second; on timeout Connect throws, and the outer catch logs
                    // it, so callers never see an exception.
                    clientStream.Connect(1000);
                    if (clientStream.IsConnected)
                    {
                        clientStream.Write(buffer, 0, buffer.Length);
                    }
                    else
                    {
                        Logger.LogError("Failed to connect to named pipe with ID: " + pipeId, 4);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to send message to named pipe with ID:" + pipeId, e, 4);
            }
        }

        public static bool AnyProcessWithNameInCurrentSession(string processName)
        {
            var processes = Process.GetProcessesByName(processName);
            var currentSessionId = Process.GetCurrentProcess().SessionId;
            var returnVal = false;
            foreach (var process in processes)
            {
                // There is no early exit, so every Process object gets disposed even after a
                // match.
                if (process.SessionId.Equals(currentSessionId)) returnVal = true;
                process.Dispose();
            }

            return returnVal;
        }
    }
}
