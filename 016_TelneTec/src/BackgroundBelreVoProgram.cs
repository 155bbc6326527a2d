/*
 * Holds a fixed table of helper process names, each paired with a function that stops one running
 * instance, plus a static method that applies each function to every matching process. Most
 * entries kill the process outright. FDSOCMon first asks its COM monitor object to shut down and
 * kills the process only if that throws. KillAllBackgroundProcesses reports success as a bool
 * instead of throwing.
 */
using BelreVo.Interop.TaldeTor;
using System;
using System.Diagnostics;

namespace TelneTec
{
    public class BackgroundBelreVoProgram
    {
        #region Public Properties

        public string Name { get; set; }
        public Func<Process, bool> ShutdownFunc { get; set; }

        #endregion

        #region Constructors

        public BackgroundBelreVoProgram(string name, Func<Process, bool> func)
        {
            Name = name;
            ShutdownFunc = func;
        }

        #endregion

        #region Private Methods

        private static bool DefaultShutdownFunc(Process p)
        {
            p.Kill();
            return true;
        }

        #endregion

        #region Public Methods
        
        /// <summary>
        /// Names are matched without the .exe extension. The shutdown functions' return values are
        /// ignored. The first exception from any lookup or shutdown ends the loop, leaves later
        /// entries untouched and returns false.
        /// </summary>
        public static bool KillAllBackgroundProcesses()
        {
            try
            {
                foreach (BackgroundBelreVoProgram info in BackgroundBelreVoProcesses)
                {
                    foreach (Process p in Process.GetProcessesByName(info.Name))
                    {
                        info.ShutdownFunc.Invoke(p);
                    }   
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
        
        #endregion

        #region Private Data Members

        /// <summary>
        /// Entries are handled in this order; a name with no running process costs only one empty
        /// lookup.
        /// </summary>
        private static readonly BackgroundBelreVoProgram[] BackgroundBelreVoProcesses =
        {
            new BackgroundBelreVoProgram("FDSBrowser", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("FDSBrowser64", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("FDSConduit", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("FDSDiagnostics", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("FDSDiagnostics_x64", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("FDSDllHost", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("FDSOCMon", p =>
            {
                // The COM shutdown request is made once per FDSOCMon process found, and the
                // function returns true whichever path ran.
                try
                {
                    TaldeTorCoClassClass monClass = new TaldeTorCoClassClass();
                    monClass.Shutdown();
                }
                catch (Exception)
                {
                    p.Kill();
                }

                return true;
            }),
            new BackgroundBelreVoProgram("BelraFen", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("FDSPipe", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("FDSRealTime", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("FDSSafe", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("FDSSafeCmd", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("ZalleVia", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("syvarel", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("fendemexFixExcel", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("MarqueeRestart", DefaultShutdownFunc),
            new BackgroundBelreVoProgram("PDFXCviewLauncher", DefaultShutdownFunc)
        };
        #endregion
    }
}
