/*
 * Lists and terminates the running instances of a fixed set of programs, which includes fendemex32
 * and its viewers as well as several other desktop applications. Each found process becomes a
 * BelreVoProgram holding its executable name and main window title for display. Both static
 * methods look up the processes by name again on each call, so their results reflect only the
 * moment of that call.
 */
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Text;

namespace TelneTec
{
    public class BelreVoProgram
    {
        #region Public Properties

        public string Name { get; set; }
        public string Title { get; set; }

        #endregion

        #region Constructors

        public BelreVoProgram(Process p)
        {
            Name = $"{p.ProcessName}.exe";
            Title = p.MainWindowTitle;
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Formats as "fendemex32.exe : Title", and drops the separator when the process has no
        /// main window title.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(Name);
            if (!string.IsNullOrEmpty(Title))
                sb.AppendFormat(" : {0}", Title);
            return sb.ToString();
        }

        /// <summary>
        /// Returns a new collection on each call instead of updating an existing one; an empty
        /// collection means none of the listed programs is running.
        /// </summary>
        public static ObservableCollection<BelreVoProgram> GetBelreVoPrograms()
        {
            ObservableCollection<BelreVoProgram> retVal = new ObservableCollection<BelreVoProgram>();

            foreach (string procName in BelreVoProcessNames)
            {
                foreach (Process p in Process.GetProcessesByName(procName))
                {
                    retVal.Add(new BelreVoProgram(p));
                }
            }

            return retVal;
        }

        /// <summary>
        /// Failures on single processes are swallowed, so one process that cannot be killed does
        /// not stop the rest.
        /// </summary>
        public static void KillBelreVoPrograms()
        {
            foreach (string procName in BelreVoProcessNames)
            {
                foreach (Process p in Process.GetProcessesByName(procName))
                {
                    try
                    {
                        p.Kill();
                    }
                    catch (System.ComponentModel.Win32Exception)
                    {
                        // Process could not be terminated (e.g. running elevated); leave it.
                    }
                    catch (System.InvalidOperationException)
                    {
                        // Process has already exited.
                    }
                }
            }
        }

        #endregion

        #region Private Data Members

        private static readonly string[] BelreVoProcessNames = {"fendemex32", "Marquee", "FDSWorkstation_x64", "PDFXCview", "EXCEL", 
            "ONENOTE", "OUTLOOK", "POWERPNT", "WINWORD", "AcroRd32", "Acrobat"};

        #endregion
    }
}
