using System;
using System.Diagnostics;
using System.IO;
using System.Windows;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
    public static class ExcelReenabler
    {
        public static void Run()
        {
            // Excel must not be running while its add-ins are re-enabled, so the user is asked to
            // close it first.
            if (ProcessHelper.ProcessExistsInCurrentSession("EXCEL"))
            {
                if (!CloseExcel())
                {
                    // user wishes to close Excel before loading Add-ins, don't run utility and let them try later
                    return;
                }
            }

            try
            {
                DisabledAddins.ManualReenable("Excel");
                Process.Start(Path.Combine(FileLocations.ProgramDir, "fendemexFixExcel.exe"));
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// Run a MessageBox style window to tell user we must close Excel first
        /// </summary>
        private static bool CloseExcel()
        {
            try
            {
                // Runs the dialog in a new Application, so this only works where no Application
                // exists yet in the AppDomain.
                var app = new Application();
                var dialog = new CloseExcelDialog();
                app.Run(dialog);
                // A cancelled or failed dialog counts as no, so nothing is re-enabled.
                return dialog.DialogResult == true;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return false;
            }
        }
    }
}
